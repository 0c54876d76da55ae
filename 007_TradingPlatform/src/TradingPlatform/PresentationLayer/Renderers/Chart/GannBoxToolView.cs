/*
 * Draws a Gann box, a rectangle spanned by anchors 0 and 1. Its other two corners are recomputed
 * into screen points 2 and 3 on each paint. Horizontal and vertical level lines are spread
 * proportionally between the smallest and largest enabled level, each with two text billets on
 * opposite sides of the box. Draw stores every level's line in its options, and IsSelectCheck
 * tests those lines plus the anchor diagonal. UpdateAdditionalPoints maps drags of corners 2 and 3
 * back onto anchors 0 and 1. Box size fields set in Draw steer GetBilletLocation, so billet
 * placement depends on the current paint.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.BusinessLayer.Utils;

namespace TradingPlatform.PresentationLayer.Renderers.Chart;

public class GannBoxToolView : ToolView
{
    /// <summary>
    /// Left and Right carry billets of horizontal levels; Top and Bottom carry those of vertical
    /// levels.
    /// </summary>
    private enum BilletSide
    {
        Left,
        Right,
        Top,
        Bottom
    }

    private const int FirstCornerPointIndex = 2;

    private const int SecondCornerPointIndex = 3;

    /// <summary>
    /// Screen copies of all anchor points, reallocated when the point count changes.
    /// </summary>
    private Point[] boxPoints;

    private int boxWidth;

    private int boxHeight;

    /// <summary>
    /// Gap between a box edge and its billet, taken as the font size truncated to an int and fixed
    /// at construction.
    /// </summary>
    private readonly int billetOffset;

    private readonly GannBoxDataCacheTool gannBoxTool;

    public override string Title
    {
        get
        {
            return g.qf.낗냹();
        }
    }

    public GannBoxToolView(DataCacheTool dataCacheTool)
        : base(dataCacheTool)
    {
        boxPoints = new Point[dataCacheTool.PointLevel];
        gannBoxTool = dataCacheTool as GannBoxDataCacheTool;
        billetOffset = (int)dataCacheTool.Font.Size;
    }

    public override void Draw(Graphics gr, ChartWindow ww, ChartRendererDrawingAdvancedParams param)
    {
        try
        {
            if (dataCacheTool.PointsInitialized <= 0)
            {
                return;
            }

            // point is anchor 0, point3 is anchor 1, and point2 and point4 are the two mixed
            // corners, (x1, y0) and (x0, y1).
            Point point = new Point(screenPoints[0][0], screenPoints[0][1]);
            Point point2 = new Point(screenPoints[1][0], screenPoints[0][1]);
            Point point3 = new Point(screenPoints[1][0], screenPoints[1][1]);
            Point point4 = new Point(screenPoints[0][0], screenPoints[1][1]);
            // Corner 2 becomes (x0, y1) and corner 3 becomes (x1, y0); writing them into
            // screenPoints lets the base view draw and drag them.
            screenPoints[2][0] = point.X;
            screenPoints[2][1] = point3.Y;
            screenPoints[3][0] = point3.X;
            screenPoints[3][1] = point.Y;
            if (boxPoints.Length != screenPoints.Length)
            {
                boxPoints = new Point[screenPoints.Length];
            }

            int num;
            for (num = 0; num < screenPoints.Length; num++)
            {
                Point point5 = new Point(screenPoints[num][0], screenPoints[num][1]);
                boxPoints[num] = point5;
            }

            if (gannBoxTool.fill)
            {
                Point[] points = new Point[4]
                {
                    boxPoints[0],
                    new Point(boxPoints[0].X, boxPoints[1].Y),
                    boxPoints[1],
                    new Point(boxPoints[1].X, boxPoints[0].Y)
                };
                DrawingHelper.DrawPolygon(gr, gannBoxTool.FillBrush, points, ww.ClientRectangle);
            }

            // Signed sizes are negative when anchor 1 lies left of or above anchor 0;
            // GetBilletLocation uses the sign to keep billets outside the box.
            boxWidth = boxPoints[1].X - boxPoints[0].X;
            boxHeight = boxPoints[1].Y - boxPoints[0].Y;
            // Enabled levels are sorted ascending, so the first and last map onto the box edges.
            List<FibonacciLevelOptions> list = gannBoxTool.HorizontalLevels.Where((FibonacciLevelOptions level) => level.IsEnabled).ToList();
            list.Sort((FibonacciLevelOptions first, FibonacciLevelOptions second) => first.Level.CompareTo(second.Level));
            List<FibonacciLevelOptions> list2 = gannBoxTool.VerticalLevels.Where((FibonacciLevelOptions level) => level.IsEnabled).ToList();
            list2.Sort((FibonacciLevelOptions first, FibonacciLevelOptions second) => first.Level.CompareTo(second.Level));
            // Two billets per enabled level; num2 walks billetRects in the same order they are
            // counted.
            BilletsCount = (list.Count + list2.Count) * 2;
            int num2 = 0;
            // A reference size is measured once for default-font levels; levels with a custom font
            // measure again below.
            Size size = gr.MeasureString(g.qf.낗넉(), gannBoxTool.Font).ToSize();
            if (list.Count > 0)
            {
                double num3 = list[0].Level;
                double num4 = list[list.Count - 1].Level;
                for (int i = 0; i < list.Count; i++)
                {
                    FibonacciLevelOptions fibonacciLevelOptions = list[i];
                    if (!fibonacciLevelOptions.IsEnabled)
                    {
                        continue;
                    }

                    Pen pen = gannBoxTool.GetLevelPen(fibonacciLevelOptions, selection.CurrentState == SelectionState.Selected);
                    Font font = (fibonacciLevelOptions.UseCustom ? fibonacciLevelOptions.CaptionFont : gannBoxTool.Font);
                    Point point7, point8;
                    point7 = default(Point);
                    point8 = default(Point);
                    string text = fibonacciLevelOptions.Level.ToString(g.qf.낗냔());
                    // The first level lies on anchor 0's y, the last on anchor 1's y, and any
                    // level between them is interpolated.
                    if (i == 0)
                    {
                        point7 = point;
                        point8 = point2;
                    }
                    else if (i == list.Count - 1)
                    {
                        point7 = point4;
                        point8 = point3;
                    }
                    else
                    {
                        // Example: levels 0, 25 and 100, box height 200 and top y 50 give level 25
                        // a ratio of 25 %, so y = 50 + 200 * 25 / 100 = 100.
                        double num5 = (fibonacciLevelOptions.Level - num3) * 100.0 / (num4 - num3);
                        int num6 = (int)((double)point.Y + (double)boxHeight * num5 / 100.0);
                        point7 = new Point(point.X, num6);
                        point8 = new Point(point3.X, num6);
                    }

                    // Endpoints are held within 10 px outside the client area, so lines toward far
                    // corners keep usable coordinates.
                    ClampToArea(ref point7, ww.ClientRectangle);
                    ClampToArea(ref point8, ww.ClientRectangle);
                    DrawingHelper.DrawLine(gr, pen, point7, point8, ww.ClientRectangle);
                    if (fibonacciLevelOptions.UseCustom)
                    {
                        pen.Dispose();
                    }

                    Size size2 = (fibonacciLevelOptions.UseCustom ? gr.MeasureString(g.qf.낗넉(), font).ToSize() : size);
                    Color captionFontColor = (fibonacciLevelOptions.UseCustom ? fibonacciLevelOptions.CaptionFontColor : default(Color));
                    // Both billets are centred vertically on the clamped level y.
                    Point point9 = this.GetBilletLocation(BilletSide.Left, size2, point7.Y, billetOffset);
                    billetRects[num2++] = DrawBilletWithText(gr, text, font, point9, captionFontColor);
                    point9 = this.GetBilletLocation(BilletSide.Right, size2, point7.Y, billetOffset);
                    billetRects[num2++] = DrawBilletWithText(gr, text, font, point9, captionFontColor);
                    // Stored as {xStart, y, xEnd}; IsSelectCheck rebuilds the horizontal segment
                    // from these three values.
                    fibonacciLevelOptions.screenPoints = new int[3] { point7.X, point7.Y, point8.X };
                }
            }

            if (list2.Count > 0)
            {
                double num7 = list2[0].Level;
                double num8 = list2[list2.Count - 1].Level;
                for (int j = 0; j < list2.Count; j++)
                {
                    FibonacciLevelOptions fibonacciLevelOptions2 = list2[j];
                    if (!fibonacciLevelOptions2.IsEnabled)
                    {
                        continue;
                    }

                    Pen pen2 = gannBoxTool.GetLevelPen(fibonacciLevelOptions2, selection.CurrentState == SelectionState.Selected);
                    Font font2 = (fibonacciLevelOptions2.UseCustom ? fibonacciLevelOptions2.CaptionFont : gannBoxTool.Font);
                    Point point11, point12;
                    point11 = default(Point);
                    point12 = default(Point);
                    string text2 = fibonacciLevelOptions2.Level.ToString(g.qf.낗냔());
                    // The first vertical level lies on anchor 0's x and the last on anchor 1's x.
                    if (j == 0)
                    {
                        point11 = point;
                        point12 = point4;
                    }
                    else if (j == list2.Count - 1)
                    {
                        point11 = point2;
                        point12 = point3;
                    }
                    else
                    {
                        // Same proportional mapping as the horizontal levels, applied to boxWidth
                        // along x.
                        double num9 = (fibonacciLevelOptions2.Level - num7) * 100.0 / (num8 - num7);
                        int num10 = (int)((double)point.X + (double)boxWidth * num9 / 100.0);
                        point11 = new Point(num10, point.Y);
                        point12 = new Point(num10, point3.Y);
                    }

                    ClampToArea(ref point11, ww.ClientRectangle);
                    ClampToArea(ref point12, ww.ClientRectangle);
                    DrawingHelper.DrawLine(gr, pen2, point11, point12, ww.ClientRectangle);
                    if (fibonacciLevelOptions2.UseCustom)
                    {
                        pen2.Dispose();
                    }

                    Size size3 = (fibonacciLevelOptions2.UseCustom ? gr.MeasureString(g.qf.낗넉(), font2).ToSize() : size);
                    Color captionFontColor2 = (fibonacciLevelOptions2.UseCustom ? fibonacciLevelOptions2.CaptionFontColor : default(Color));
                    Point point10 = this.GetBilletLocation(BilletSide.Top, size3, point11.X, billetOffset);
                    billetRects[num2++] = DrawBilletWithText(gr, text2, font2, point10, captionFontColor2);
                    point10 = this.GetBilletLocation(BilletSide.Bottom, size3, point11.X, billetOffset);
                    billetRects[num2++] = DrawBilletWithText(gr, text2, font2, point10, captionFontColor2);
                    // Stored as {x, yStart, yEnd} for the vertical segment rebuilt in
                    // IsSelectCheck.
                    fibonacciLevelOptions2.screenPoints = new int[3] { point11.X, point11.Y, point12.Y };
                }
            }

            base.Draw(gr, ww, param);
        }
        catch (Exception)
        {
        }
    }

    public override bool IsSelectCheck(int x, int y, Rectangle screenRect)
    {
        foreach (FibonacciLevelOptions item in gannBoxTool.HorizontalLevels.Where((FibonacciLevelOptions level) => level.IsEnabled))
        {
            // Levels with no stored segment, because they were never drawn, are skipped.
            if (item.screenPoints != null && IsSelectedLineWithRay(new Point(item.screenPoints[0], item.screenPoints[1]), new Point(item.screenPoints[2], item.screenPoints[1]), screenRect, x, y))
            {
                return true;
            }
        }

        foreach (FibonacciLevelOptions item2 in gannBoxTool.VerticalLevels.Where((FibonacciLevelOptions level) => level.IsEnabled))
        {
            if (item2.screenPoints != null && IsSelectedLineWithRay(new Point(item2.screenPoints[0], item2.screenPoints[1]), new Point(item2.screenPoints[0], item2.screenPoints[2]), screenRect, x, y))
            {
                return true;
            }
        }

        // Finally, the anchor 0 to anchor 1 diagonal is tested as a finite section by comparing
        // its squared distance with HitTestSize.
        if (ChartMath.CalcDistanceSqrFromPointToSection(screenPoints[0], screenPoints[1], x, y) <= (double)dataCacheTool.HitTestSize)
        {
            return true;
        }

        return false;
    }

    protected override void DrawSelection(Graphics gr, ChartWindow ww, ChartRendererDrawingAdvancedParams param)
    {
        DrawAllPoints(gr, ww);
    }

    /// <summary>
    /// Keeps the data points rectangular. Dragging corner 2, which is (x0, y1), sets anchor 0's x
    /// and anchor 1's y; dragging corner 3, which is (x1, y0), sets anchor 1's x and anchor 0's y.
    /// Any other index changes nothing.
    /// </summary>
    internal override void UpdateAdditionalPoints(ChartWindow window, int pointIndex, ChartCashItemSeries series = null)
    {
        switch (pointIndex)
        {
            case 2:
                dataCacheTool.Points[0][0] = dataCacheTool.Points[pointIndex][0];
                dataCacheTool.Points[1][1] = dataCacheTool.Points[pointIndex][1];
                break;
            case 3:
                dataCacheTool.Points[1][0] = dataCacheTool.Points[pointIndex][0];
                dataCacheTool.Points[0][1] = dataCacheTool.Points[pointIndex][1];
                break;
        }
    }

    /// <summary>
    /// Places a billet just outside the box edge named by side, centred on position. Example: Left
    /// with positive boxWidth, left edge 100, billet width 40 and offset 9 gives x = 100 - 40 - 9 =
    /// 51. When boxWidth is not positive, anchor 0 is the right edge, so the billet goes to its
    /// right at 109.
    /// </summary>
    private Point GetBilletLocation(BilletSide side, Size billetSize, int position, int offset)
    {
        switch (side)
        {
            case BilletSide.Left:
                return new Point((boxWidth > 0) ? (boxPoints[0].X - billetSize.Width - offset) : (boxPoints[0].X + offset), position - billetSize.Height / 2);
            case BilletSide.Right:
                return new Point((boxWidth > 0) ? (boxPoints[1].X + offset) : (boxPoints[1].X - billetSize.Width - offset), position - billetSize.Height / 2);
            case BilletSide.Top:
                return new Point(position - billetSize.Width / 2, (boxHeight > 0) ? (boxPoints[0].Y - billetSize.Height - offset) : (boxPoints[0].Y + offset));
            case BilletSide.Bottom:
                return new Point(position - billetSize.Width / 2, (boxHeight > 0) ? (boxPoints[1].Y + offset) : (boxPoints[1].Y - billetSize.Height - offset));
            default:
                return default(Point);
        }
    }

    /// <summary>
    /// Each axis is limited independently to 10 px beyond the area's edges. Example: x -50 with
    /// Left 0 becomes -10.
    /// </summary>
    private static void ClampToArea(ref Point point, Rectangle area)
    {
        if (point.X < area.Left - 10)
        {
            point.X = area.Left - 10;
        }
        else if (point.X > area.Right + 10)
        {
            point.X = area.Right + 10;
        }

        if (point.Y < area.Top - 10)
        {
            point.Y = area.Top - 10;
        }
        else if (point.Y > area.Bottom + 10)
        {
            point.Y = area.Bottom + 10;
        }
    }
}
