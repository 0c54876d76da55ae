/*
 * Draws a Gann fan as rays from anchor 0. Each ray's slope is the anchor 0 to anchor 1 slope
 * multiplied by a level's AngleRatio, and each ray runs to the client-area edge in the direction
 * of anchor 1. Every paint recomputes levelLines for every level, and IsSelectCheck tests the
 * stored segments. With ShowFilledArea, the wedge between each enabled ray and the previous
 * enabled ray is filled. Labels are drawn only in Angles format, and the middle level also shows
 * the anchor line's angle in degrees.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Runtime.CompilerServices;
using TradingPlatform.BusinessLayer.Chart;

namespace TradingPlatform.PresentationLayer.Renderers.Chart;

public class GannFanToolView : ToolView
{
    private System.Drawing.StringFormat labelFormat = new StringFormat();
    /// <summary>
    /// Per-level ray segments as {x0, y0, x1, y1} in screen pixels, indexed like LevelOptions.
    /// </summary>
    private double[][] levelLines;
    private readonly int levelsCount;
    private GannFanDataCacheTool gannFanTool;

    public override string Title
    {
        get
        {
            return g.qf.낗낥();
        }
    }

    public GannFanToolView(DataCacheTool dcTool)
        : base(dcTool)
    {
        gannFanTool = dcTool as GannFanDataCacheTool;
        levelsCount = gannFanTool.LevelOptions.Length;
        levelLines = new double[levelsCount][];
        // One billet slot per level, indexed by level.
        BilletsCount = levelsCount;
        labelFormat.LineAlignment = StringAlignment.Far;
        labelFormat.Alignment = StringAlignment.Far;
        labelFormat.FormatFlags = StringFormatFlags.NoWrap;
    }

    public override bool IsSelectCheck(int x, int y, Rectangle screenRect)
    {
        double[][] array = levelLines;
        foreach (double[] array2 in array)
        {
            if (array2 != null && IsSelectedLineWithRay(new Point((int)array2[0], (int)array2[1]), new Point((int)array2[2], (int)array2[3]), screenRect, x, y))
            {
                return true;
            }
        }

        return false;
    }

    /// <summary>
    /// Point-slope form through anchor 0, which every ray shares.
    /// </summary>
    private double GetYOnLine(double x, double slope)
    {
        return slope * (x - (double)screenPoints[0][0]) + (double)screenPoints[0][1];
    }

    private double GetXOnLine(double y, double slope)
    {
        return (y - (double)screenPoints[0][1]) / slope + (double)screenPoints[0][0];
    }

    private void DrawLevels(Graphics gr, ChartWindow ww, bool selected)
    {
        // When the two anchors coincide there is no direction, so nothing is drawn and levelLines
        // keeps its previous contents.
        if (screenPoints[1][0] == screenPoints[0][0] && screenPoints[1][1] == screenPoints[0][1])
        {
            return;
        }

        Rectangle clientRectangle = ww.ClientRectangle;
        double num = screenPoints[1][0] - screenPoints[0][0];
        double num2 = screenPoints[1][1] - screenPoints[0][1];
        // num3 and num4 are the vertical and horizontal edges the rays head toward, picked from
        // the signs of dx and dy.
        double num3 = ((num > 0.0) ? clientRectangle.Right : clientRectangle.Left);
        double num4 = ((num2 > 0.0) ? clientRectangle.Bottom : clientRectangle.Top);
        double[] array = null;
        for (int i = 0; i < levelsCount; i++)
        {
            GannFanDataCacheTool.LevelOption levelOption = gannFanTool.LevelOptions[i];
            levelLines[i] = new double[4]
            {
                screenPoints[0][0],
                screenPoints[0][1],
                num3,
                GetYOnLine(num3, num2 / num * levelOption.AngleRatio)
            };
            // If the ray leaves the view vertically before reaching the side edge, it is cut at
            // the top or bottom edge instead. Example: anchor 0 (100, 100), anchor 1 (200, 150)
            // and ratio 2 give slope 1, so the right edge 800 gives y 800; with bottom 500 the ray
            // is recut to end at (500, 500).
            if (levelLines[i][3] > (double)clientRectangle.Bottom || levelLines[i][3] < (double)clientRectangle.Top)
            {
                levelLines[i] = new double[4]
                {
                    screenPoints[0][0],
                    screenPoints[0][1],
                    (int)GetXOnLine(num4, num2 / num * levelOption.AngleRatio),
                    num4
                };
            }

            if (!levelOption.Enable)
            {
                continue;
            }

            Pen pen = null;
            pen = (levelOption.UseCustom ? ((!selected) ? levelOption.Pen : levelOption.PenHighlight) : ((!selected) ? gannFanTool.Pen : gannFanTool.PenHighlight));
            DrawLineWithRay(gr, ww, levelLines[i][0], levelLines[i][1], levelLines[i][2], levelLines[i][3], DrawingRayType.NoRay, pen, null, selected, dataCacheTool.PenHalo);
            if (gannFanTool.ShowFilledArea && array != null)
            {
                List<Point> list = new List<Point>
                {
                    new Point((int)levelLines[i][0], (int)levelLines[i][1]),
                    new Point((int)levelLines[i][2], (int)levelLines[i][3])
                };
                // Rays that end on different edges differ in both coordinates, so the client-area
                // corner (num3, num4) is added to let the wedge follow the view's corner.
                if (levelLines[i][2] != array[2] && levelLines[i][3] != array[3])
                {
                    list.Add(new Point((int)num3, (int)num4));
                }

                list.Add(new Point((int)array[2], (int)array[3]));
                DrawingHelper.FillPolygon(gr, levelOption.UseCustom ? levelOption.FilledAreaBrush : gannFanTool.FilledAreaBrush, list.ToArray(), clientRectangle);
            }

            // Only enabled rays become the previous ray, because disabled ones continue before
            // this point.
            array = levelLines[i];
        }

        // A horizontal or vertical anchor line makes the slope zero or infinite, and label
        // placement divides or multiplies by it, so labels are skipped.
        if (num2 / num == 0.0 || double.IsInfinity(num2 / num))
        {
            return;
        }

        if (gannFanTool.dataFormat == GannFanDataCacheTool.DataFormat.Angles)
        {
            for (int j = 0; j < levelsCount; j++)
            {
                GannFanDataCacheTool.LevelOption levelOption2 = gannFanTool.LevelOptions[j];
                if (!levelOption2.Enable)
                {
                    continue;
                }

                Font font = levelOption2.Font;
                Color color = (levelOption2.UseCustom ? levelOption2.FontColor : gannFanTool.FontColor);
                // Levels from the middle index upward are labelled where their ray crosses anchor
                // 1's x; lower levels are labelled where theirs crosses anchor 1's y.
                if (j >= levelsCount / 2)
                {
                    string text = levelOption2.Name;
                    if (j == levelsCount / 2)
                    {
                        string text2 = text;
                        DefaultInterpolatedStringHandler defaultInterpolatedStringHandler = new DefaultInterpolatedStringHandler(4, 1);
                        defaultInterpolatedStringHandler.AppendLiteral(g.qf.냯());
                        defaultInterpolatedStringHandler.AppendFormatted<double>(GetAngle(screenPoints[0][0], screenPoints[0][1], screenPoints[1][0], screenPoints[1][1]));
                        defaultInterpolatedStringHandler.AppendLiteral(g.qf.낗낼());
                        text = text2 + defaultInterpolatedStringHandler.ToStringAndClear();
                    }

                    billetRects[j] = DrawFibonacciText(gr, ww, screenPoints[1][0], (int)GetYOnLine(screenPoints[1][0], num2 / num * levelOption2.AngleRatio), text, font, color);
                }
                else
                {
                    billetRects[j] = DrawFibonacciText(gr, ww, (int)GetXOnLine(screenPoints[1][1], num2 / num * levelOption2.AngleRatio), screenPoints[1][1], levelOption2.Name, font, color);
                }
            }
        }
    }

    private double GetAngle(double x1, double y1, double x2, double y2)
    {
        // Screen y grows downward, so the ratio is negated before Atan. Example: (0, 100) to (100,
        // 0) gives -(100 / -100) = 1, which is 45 degrees after rounding.
        return (int)Math.Round(Math.Atan(0.0 - (y1 - y2) / (x1 - x2)) * 180.0 / Math.PI);
    }

    /// <summary>
    /// An empty override suppresses the base view's selected-line drawing for this tool.
    /// </summary>
    protected override void DrawSelectedLine(Graphics gr, ChartWindow ww, int x1, int y1, int x2, int y2)
    {
    }

    public override void Draw(Graphics gr, ChartWindow ww, ChartRendererDrawingAdvancedParams param)
    {
        DrawLevels(gr, ww, selected: false);
        base.Draw(gr, ww, param);
    }

    protected override void DrawSelection(Graphics gr, ChartWindow ww, ChartRendererDrawingAdvancedParams param)
    {
        if (AllowSelection())
        {
            DrawLevels(gr, ww, selected: true);
        }

        // Highlighted rays are painted before the base selection drawing.
        base.DrawSelection(gr, ww, param);
    }
}
