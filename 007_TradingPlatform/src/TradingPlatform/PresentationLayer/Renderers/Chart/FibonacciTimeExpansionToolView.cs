/*
 * Draws a Fibonacci time expansion as vertical lines. Each line's x is the horizontal span between
 * anchors 0 and 1, scaled by an enabled level's percentage and measured from a start x that
 * subclasses can move. Draw paints the levels in normal style before the base tool, and
 * DrawSelection repaints them highlighted and then draws the anchor points. DrawLevels stores each
 * drawn line's segment in its level options, and IsSelectCheck later tests those stored segments,
 * so hit testing follows the most recent paint. Optional fills cover the band between consecutive
 * enabled levels, and captions go into billetRects at the level's index.
 */
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.BusinessLayer.Utils;

namespace TradingPlatform.PresentationLayer.Renderers.Chart;

public class FibonacciTimeExpansionToolView : ToolView
{
    public override string Title
    {
        get
        {
            return DrawingType.FibonacciTimeExpansion.GetDescription();
        }
    }

    public FibonacciTimeExpansionToolView(DataCacheTool dcTool)
        : base(dcTool)
    {
        // One billet slot per configured level, enabled or not, so DrawLevels can index
        // billetRects by the level index i.
        BilletsCount = (dataCacheTool as FibonacciTimeExpansionDataCacheTool).levelsOptions.Length;
    }

    private void DrawLevels(Graphics gr, ChartWindow ww, bool selected)
    {
        FibonacciTimeExpansionDataCacheTool fibonacciTimeExpansionDataCacheTool = dataCacheTool as FibonacciTimeExpansionDataCacheTool;
        FibonacciLevelOptions[] levels = fibonacciTimeExpansionDataCacheTool.levelsOptions;
        double[][] points = fibonacciTimeExpansionDataCacheTool.Points;
        Rectangle clientRectangle = ww.ClientRectangle;
        // Signed pixel span from anchor 0 to anchor 1; a negative span mirrors the levels to the
        // left of the start x.
        int num = screenPoints[1][0] - screenPoints[0][0];
        string text = fibonacciTimeExpansionDataCacheTool.Symbol.Name;
        // fibLineStyle and num2 carry the style and x of the previous enabled level, so the band
        // between two neighbours is filled with the earlier level's brush.
        BaseFibonacciDataCacheTool.FibLineStyle fibLineStyle = null;
        int num2 = 0;
        for (int i = 0; i < levels.Length; i++)
        {
            FibonacciLevelOptions fibonacciLevelOptions = levels[i];
            if (!fibonacciLevelOptions.IsEnabled)
            {
                continue;
            }

            BaseFibonacciDataCacheTool.FibLineStyle fibLineStyle2 = fibonacciTimeExpansionDataCacheTool.GetFibLineStyle(selected, levels, i);
            // Example: start x 300, span 200, level 161.8 gives 300 + 200 * 1.618 = 623.6,
            // truncated to 623.
            int num3 = (int)((double)StartScreenPointX + (double)num * fibonacciLevelOptions.Level * 0.01);
            // A fill needs a previous enabled level, and it is skipped in the highlighted pass so
            // selection does not repaint the bands.
            if (fibonacciTimeExpansionDataCacheTool.ShowFilledArea && fibLineStyle != null && !selected)
            {
                int top = clientRectangle.Top;
                int bottom = clientRectangle.Bottom;
                int num5;
                int num4;
                // The two x values are ordered so the band rectangle runs left to right whatever
                // the level order or the sign of the span.
                if (num2 > num3)
                {
                    num5 = num3;
                    num4 = num2;
                }
                else
                {
                    num5 = num2;
                    num4 = num3;
                }

                // Top and bottom come from the client rectangle itself, so only horizontal overlap
                // with the client area can reject the band.
                if (top <= clientRectangle.Bottom && bottom >= clientRectangle.Top && num4 >= clientRectangle.Left && num5 <= clientRectangle.Right)
                {
                    Point[] pl = new Point[4]
                    {
                        new Point(num5, top),
                        new Point(num4, top),
                        new Point(num4, bottom),
                        new Point(num5, bottom)
                    };
                    DrawingHelper.DrawPolygon(gr, fibLineStyle.FillAreaBrush, pl, clientRectangle);
                }
            }

            // Tracking is updated before the visibility test, so a level outside the view still
            // bounds the band drawn for the next level.
            num2 = num3;
            fibLineStyle = fibLineStyle2;
            // A line on or beyond the left or right edge gets no line, no caption and no new
            // screenPoints in this paint.
            if (num3 <= clientRectangle.X || num3 >= clientRectangle.Right)
            {
                continue;
            }

            DrawLineWithRay(gr, ww, num3, clientRectangle.Y + 2, num3, clientRectangle.Bottom - 1, DrawingRayType.NoRay, fibLineStyle2.LinePen, null, selected, dataCacheTool.PenHalo);
            // This stored segment is what IsSelectCheck measures the cursor against.
            fibonacciLevelOptions.screenPoints = new int[4] { num3, clientRectangle.Y + 2, num3, clientRectangle.Bottom - 1 };
            if (!selected)
            {
                string text2 = FormatFibonacciText(fibonacciLevelOptions.Level, points, text);
                Point point = Point.Empty;
                switch (fibonacciTimeExpansionDataCacheTool.BilletPosition)
                {
                    case DrawingBilletPosition.FixedLeft:
                        // FixedLeft ends the caption 7 px left of the line by subtracting its
                        // measured width; FixedRight starts it 3 px to the right. Both sit 5 px
                        // above the bottom edge.
                        point = new Point((int)(num3 - gr.MeasureString(text2, fibLineStyle2.CaptionFont).Width - 7f), clientRectangle.Bottom - 5);
                        break;
                    case DrawingBilletPosition.FixedRight:
                        point = new Point(num3 + 3, clientRectangle.Bottom - 5);
                        break;
                }

                // A zero dataFormat draws no caption, and billetRects[i] is left unassigned in
                // that case.
                if (fibonacciTimeExpansionDataCacheTool.dataFormat != 0)
                {
                    billetRects[i] = DrawFibonacciText(gr, ww, point.X, point.Y, text2, fibLineStyle2.CaptionFont, fibLineStyle2.CaptionFontColor);
                }
            }
        }
    }

    /// <summary>
    /// Level offsets are measured from anchor 1's x by default.
    /// </summary>
    protected virtual int StartScreenPointX => screenPoints[1][0];

    public override void Draw(Graphics gr, ChartWindow ww, ChartRendererDrawingAdvancedParams param)
    {
        // Levels are painted first so the base tool's drawing lands on top of them.
        DrawLevels(gr, ww, selected: false);
        base.Draw(gr, ww, param);
    }

    protected override void DrawSelection(Graphics gr, ChartWindow ww, ChartRendererDrawingAdvancedParams param)
    {
        if (AllowSelection())
        {
            // Anchor points are drawn even when AllowSelection refuses the highlighted levels.
            DrawLevels(gr, ww, selected: true);
        }

        DrawAllPoints(gr, ww);
    }

    public override bool IsSelectCheck(int x, int y, Rectangle screenRect)
    {
        FibonacciTimeExpansionDataCacheTool fibonacciTimeExpansionDataCacheTool = dataCacheTool as FibonacciTimeExpansionDataCacheTool;
        FibonacciLevelOptions[] array = fibonacciTimeExpansionDataCacheTool.levelsOptions;
        for (int i = 0; i < array.Length; i++)
        {
            FibonacciLevelOptions fibonacciLevelOptions = array[i];
            // Levels that are disabled, or have no stored segment because they were never drawn,
            // are skipped. The squared point-to-line distance is compared directly with
            // HitTestSize.
            if (fibonacciLevelOptions.IsEnabled && fibonacciLevelOptions.screenPoints != null && ChartMath.CalcDistanceSqrFromPointToLine(new int[2] { fibonacciLevelOptions.screenPoints[0], fibonacciLevelOptions.screenPoints[1] }, new int[2] { fibonacciLevelOptions.screenPoints[2], fibonacciLevelOptions.screenPoints[3] }, x, y) <= (double)dataCacheTool.HitTestSize)
            {
                return true;
            }
        }

        return base.IsSelectCheck(x, y, screenRect);
    }

    protected override void DrawGeneralLines(Graphics gr, ChartWindow ww)
    {
        BaseFibonacciDataCacheTool baseFibonacciDataCacheTool = dataCacheTool as BaseFibonacciDataCacheTool;
        // The anchor 0 to anchor 1 trend line is drawn unless a Fibonacci tool has TrendLineShowed
        // turned off.
        if (baseFibonacciDataCacheTool == null || baseFibonacciDataCacheTool.TrendLineShowed)
        {
            DrawGeneralLineWithRay(gr, ww, screenPoints[0][0], screenPoints[0][1], screenPoints[1][0], screenPoints[1][1], dataCacheTool.RayType);
        }
    }
}
