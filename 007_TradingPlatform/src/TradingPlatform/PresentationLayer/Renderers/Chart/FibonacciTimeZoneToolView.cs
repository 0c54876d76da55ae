/*
 * Draws Fibonacci time zones as vertical lines at bar offsets 1, 2, 3, 5, 8, … after the bar of
 * anchor 0, up to bar ww.i1. Each paint clears zoneLines and refills it with only the segments
 * actually drawn. IsSelectCheck tests just those segments, so selection follows the last paint,
 * whether normal or highlighted.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using TradingPlatform.BusinessLayer.Chart;

namespace TradingPlatform.PresentationLayer.Renderers.Chart;

public class FibonacciTimeZoneToolView : ToolView
{
    /// <summary>
    /// Drawn segments as {x, yTop, x, yBottom} in screen pixels.
    /// </summary>
    private List<int[]> zoneLines;

    public override string Title
    {
        get
        {
            return g.qf.낗넀();
        }
    }

    public FibonacciTimeZoneToolView(DataCacheTool dcTool)
        : base(dcTool)
    {
        zoneLines = new List<int[]>();
    }

    public override bool IsSelectCheck(int x, int y, Rectangle screenRect)
    {
        // With no lines drawn, the list is empty and nothing can be selected.
        for (int i = 0; i < zoneLines.Count; i++)
        {
            int[] array = zoneLines[i];
            if (ChartMath.CalcDistanceSqrFromPointToLine(new int[2] { array[0], array[1] }, new int[2] { array[2], array[3] }, x, y) <= (double)dataCacheTool.HitTestSize)
            {
                return true;
            }
        }

        return false;
    }

    private void DrawZones(Graphics gr, ChartWindow ww, bool selected)
    {
        zoneLines.Clear();
        FibonacciTimeZoneDataCacheTool fibonacciTimeZoneDataCacheTool = dataCacheTool as FibonacciTimeZoneDataCacheTool;
        _ = fibonacciTimeZoneDataCacheTool.Points;
        Rectangle clientRectangle = ww.ClientRectangle;
        Pen pen = (selected ? fibonacciTimeZoneDataCacheTool.PenHighlight : fibonacciTimeZoneDataCacheTool.Pen);
        // Bar index of anchor 0, rounded to the nearest whole bar.
        int val = (int)Math.Round(ww.PointsConverter.GetBarIndex(dataCacheTool.Points[0][0]));
        // num is the current offset and num2 the previous term. After num += num2; num2 = num -
        // num2 the pair goes (1,1) → (2,1) → (3,2) → (5,3), so the offsets are 1, 2, 3, 5, 8.
        int num = 1;
        int num2 = 1;
        while (num + val <= ww.i1)
        {
            // The x is counted back from the right edge, with bar i1 at Right - 2 * XScale.
            // Example: Right 800, XScale 10, i1 100, bar 95 gives 800 - (100 - 95 + 2) * 10 = 730.
            int num3 = (int)((double)clientRectangle.Right - (double)(ww.i1 - (num + val) + 2) * ww.XScale);
            // Every skip branch must still advance the sequence; otherwise the loop would never
            // reach i1.
            if (num3 <= clientRectangle.X || num3 >= clientRectangle.Right)
            {
                num += num2;
                num2 = num - num2;
                continue;
            }

            int num4 = clientRectangle.Y + 2;
            int num5 = clientRectangle.Bottom - 1;
            // A client area too short for a line skips the line but keeps advancing the sequence.
            if (num5 <= num4)
            {
                num += num2;
                num2 = num - num2;
                continue;
            }

            DrawLineWithRay(gr, ww, num3, num4, num3, num5, DrawingRayType.NoRay, pen, null, selected, dataCacheTool.PenHalo);
            zoneLines.Add(new int[4] { num3, num4, num3, num5 });
            num += num2;
            num2 = num - num2;
        }
    }

    public override void Draw(Graphics gr, ChartWindow ww, ChartRendererDrawingAdvancedParams param)
    {
        DrawZones(gr, ww, selected: false);
        base.Draw(gr, ww, param);
    }

    protected override void DrawSelection(Graphics gr, ChartWindow ww, ChartRendererDrawingAdvancedParams param)
    {
        if (AllowSelection())
        {
            DrawZones(gr, ww, selected: true);
        }
    }
}
