/*
 * Draws a Fibonacci fan. Each enabled level gets a ray from the first anchor through a point on
 * the vertical span between the two anchors, with an optional filled wedge between neighbouring
 * rays. Each level's caption then goes where its ray meets the chart's top, bottom or side edge.
 * Draw runs the normal pass, while DrawSelection draws the same rays highlighted and skips the
 * fills and captions. Every drawn ray stores its far screen Y on its level option, and
 * IsSelectCheck reads that value back, so a level is hit-tested only after a draw has set it.
 */
using System;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.BusinessLayer.Utils;

namespace TradingPlatform.PresentationLayer.Renderers.Chart;

public class FibonacciFansToolView : ToolView
{
    private StringFormat sf = new StringFormat();

    public override string Title => Rs.FibonacciFans;

    public FibonacciFansToolView(DataCacheTool dcTool)
        : base(dcTool)
    {
        sf.LineAlignment = StringAlignment.Far;
        sf.Alignment = StringAlignment.Far;
        sf.FormatFlags = StringFormatFlags.NoWrap;
    }


    /// <summary>
    /// Runs two loops over the level options. The first draws the rays and fills, and it records
    /// each level's screen Y and style by level index. The second runs only in the normal pass and
    /// places the captions. Disabled levels are skipped in both loops, and their slots in billetY
    /// and lineStyles stay at default values.
    /// </summary>
    private void DisplayStyle1(Graphics gr, ChartWindow ww, ChartRendererDrawingAdvancedParams param, bool isSelected)
    {
        FibonacciFansDataCacheTool fibonacciFansDataCacheTool = dataCacheTool as FibonacciFansDataCacheTool;
        FibonacciLevelOptions[] levelsOptions = fibonacciFansDataCacheTool.levelsOptions;
        double[][] points = fibonacciFansDataCacheTool.Points;
        Rectangle clientRectangle = ww.ClientRectangle;
        _ = isSelected ? fibonacciFansDataCacheTool.PenHighlight : fibonacciFansDataCacheTool.Pen;
        Font font = fibonacciFansDataCacheTool.Font;
        _ = fibonacciFansDataCacheTool.FontColor;
        string title = fibonacciFansDataCacheTool.Symbol.Name;
        // Counts every level option, enabled or not, so the count matches the level index j used
        // for billetRects below.
        BilletsCount = levelsOptions.Length;
        // Only the main window follows the chart's series data type; any other window always
        // converts prices as Absolute.
        ChartCashItemSeriesDataType chartDataType = (ChartCashItemSeriesDataType)(ww.IsMainWindow ? param.EvnorixChart.cashItemSeriesSettings.DataType : ChartCashItemSeriesDataType.Absolute);

        
        
        // Carries the far end and style of the previous enabled ray, so each later ray can fill
        // the triangle between itself and that one. The first enabled ray finds leftStyle null and
        // gets no fill.
        int[] left = null;
        BaseFibonacciDataCacheTool.FibLineStyle leftStyle = null;
        double[] billetY = new double[levelsOptions.Length];
        BaseFibonacciDataCacheTool.FibLineStyle[] lineStyles = new BaseFibonacciDataCacheTool.FibLineStyle[levelsOptions.Length];
        for (int i = 0; i < levelsOptions.Length; i++)
        {
            FibonacciLevelOptions levels = levelsOptions[i];
            if (!levels.IsEnabled)
                continue;

            BaseFibonacciDataCacheTool.FibLineStyle lineStyle = fibonacciFansDataCacheTool.GetFibLineStyle(isSelected, levelsOptions, i);

          

            // Screen position of the level on the trend line, interpolated from the two anchors by
            // (100 - Level) percent; Level 50 gives the point halfway between them (factor 0.5).
            double y = screenPoints[0][1] + (screenPoints[1][1] - screenPoints[0][1]) * (100 - levels.Level) / 100.0;
            // The level's position in price space between the two anchor prices. For anchors at
            // 100 and 200 and Level 38.2, it gives 100 + 100 × 61.8 / 100 = 161.8. Level 100 lands
            // on the first anchor and Level 0 on the second.
            double screenY = points[0][1] + (points[1][1] - points[0][1]) * (100 - levels.Level) / 100.0;

            //rightY есть точка пересечения лучей
            billetY[i] = y;
            lineStyles[i] = lineStyle;
            // Moves 20 more offsets past the level point, measured from the first anchor's price,
            // so the far point is 21 offsets from the first anchor. For 100 and 161.8 this gives
            // 161.8 + 61.8 × 20 = 1397.8. The X in right uses the same factor (x1 + 20 × (x1 −
            // x0)), which keeps the far point on the line from the first anchor through the level
            // point.
            double rightY = screenY +(screenY - points[0][1]) * 20;
            // Turns the far price into a screen Y. Relative and Log first pass the price through
            // the chart's converter for that mode.
            switch (chartDataType)
            {
                case ChartCashItemSeriesDataType.Absolute:
                    rightY= ww.PointsConverter.GetScreenY(rightY);
                    break;
                case ChartCashItemSeriesDataType.Relative:
                    rightY = ww.PointsConverter.GetScreenY(param.EvnorixChart.cashItemSeriesSettings.relativeDataConverter.Calculate(rightY));
                    break;
                case ChartCashItemSeriesDataType.Log:
                    rightY = ww.PointsConverter.GetScreenY(param.EvnorixChart.cashItemSeriesSettings.logDataConverter.Calculate(rightY));
                    break;
            }

            int[] right = new[] { 
                screenPoints[1][0] + 20*(screenPoints[1][0]-screenPoints[0][0]),
                (int)rightY};
            DrawLineWithRay(gr, ww, screenPoints[0][0], screenPoints[0][1], right[0], right[1], DrawingRayType.Ray, lineStyle.LinePen, dataCacheTool.PenRay, isSelected, dataCacheTool.PenHalo);

            // Only the far Y is stored. IsSelectCheck rebuilds the far X with the same 20×
            // formula, so both places must change together.
            levels.screenPoints = new int[] { (int)rightY };

            // Fills only in the normal pass and only once a previous enabled ray exists, using the
            // previous ray's fill brush.
            if (fibonacciFansDataCacheTool.ShowFilledArea && leftStyle != null && !isSelected)
            {
                Point[] areaPoints = new Point[3]
                {
                    new Point(screenPoints[0][0], screenPoints[0][1]),
                    new Point(right[0],right[1]),
                    new Point(left[0], left[1])
                };
                DrawingHelper.FillPolygon(gr, leftStyle.FillAreaBrush, areaPoints, clientRectangle);
            }
            left = right;
            leftStyle = lineStyle;
        }

        if (isSelected)
        {
            return;
        }
        for (int j = 0; j < levelsOptions.Length; j++)
        {
            if (!levelsOptions[j].IsEnabled)
            {
                continue;
            }

            double levelY = billetY[j];
            BaseFibonacciDataCacheTool.FibLineStyle levelStyle = lineStyles[j];
            // Captions that meet a side edge go at the client area's right edge, not at the anchor
            // points.
            double right = clientRectangle.Right; // меняем местами left right для переноса подписей с точек на закраи
            string nText = FormatFibonacciText(levelsOptions[j].Level, points, title);
            SizeF sizeF = gr.MeasureString(nText, levelStyle.CaptionFont);

            // sizeF is measured before the text is cleared, so the right-edge billet below is
            // still offset by the full caption width.
            if (fibonacciFansDataCacheTool.dataFormat==FibonacciFansDataCacheTool.DataFormat.None)
            {
                nText = string.Empty;
            }

            // The level lies below the first anchor on screen, so the caption goes where the ray
            // crosses the bottom edge. The line through (x0, y0) and (x1, levelY) is extended to Y
            // = bottom. With y0 = 100, levelY = 200, bottom = 500, x0 = 100 and x1 = 200, it gives
            // 300 / 100 × 100 + 200 = 500.
            if (screenPoints[0][1] < levelY)
            {
                double bottomX = ((double)clientRectangle.Height + (double)clientRectangle.Y - levelY) / (levelY - screenPoints[0][1]) * (double)(screenPoints[1][0] - screenPoints[0][0]) + (double)screenPoints[1][0];
                if (double.IsNaN(bottomX))
                {
                    continue;
                }

                // Draws only if the crossing lies inside the client width and the first anchor is
                // above the bottom edge.
                if (bottomX > 0.0 && bottomX < (double)clientRectangle.Width && (double)screenPoints[0][1] < (double)clientRectangle.Height + (double)clientRectangle.Y)
                {
                    billetRects[j] = DrawFibonacciText(gr, ww, (int)bottomX, (int)((double)clientRectangle.Height + (double)clientRectangle.Y) - (font.Height - 4) / 2, nText, levelStyle.CaptionFont, levelStyle.CaptionFontColor);
                }
            }
            else
            {
                // Same extension up to the top edge. When levelY equals y0, the division by zero
                // gives either an infinite X, which fails the range test, or NaN, which is
                // skipped.
                double topX = ((double)clientRectangle.Y - levelY) / (levelY - screenPoints[0][1]) * (double)(screenPoints[1][0] - screenPoints[0][0]) + (double)screenPoints[1][0];
                if (double.IsNaN(topX))
                {
                    continue;
                }

                if (topX > (double)clientRectangle.Left && topX < (double)clientRectangle.Width && screenPoints[0][1] - clientRectangle.Y > 0)
                {
                    billetRects[j] = DrawFibonacciText(gr, ww, (int)topX, levelStyle.CaptionFont.Height + 2 + clientRectangle.Y, nText, levelStyle.CaptionFont, levelStyle.CaptionFontColor);
                }
            }

            // When the second anchor is right of the first, a billet goes where the ray meets the
            // right edge. With x0 = 100, x1 = 200, y0 = 100, levelY = 150 and right = 600, edgeY =
            // 400 × 50 / 100 + 150 = 350. It is skipped when that Y falls outside the client
            // height.
            if (screenPoints[1][0] > screenPoints[0][0])
            {
                double edgeY = ((double)right - (double)(int)screenPoints[1][0]) * (levelY - screenPoints[0][1]) / (double)(screenPoints[1][0] - screenPoints[0][0]) + levelY;
                if (double.IsNaN(edgeY) || edgeY > (double)clientRectangle.Bottom || edgeY < 0.0 || (double)screenPoints[0][0] > right)
                {
                    continue;
                }

                using (new SolidBrush(levelStyle.CaptionFontColor))
                {
                    // Places the billet so it ends 8 px inside the right edge, based on the
                    // measured caption width.
                    billetRects[j] = DrawBilletWithText(gr, nText, levelStyle.CaptionFont, new Point((int)right - (int)sizeF.Width - 8, Convert.ToInt32(edgeY)), levelStyle.CaptionFontColor);
                }
            }
            else
            {
                // Otherwise the crossing with the left edge is used. Equal anchor X values divide
                // by zero, and the result fails the range tests.
                double leftEdgeY = ((double)clientRectangle.Left - (double)(int)screenPoints[1][0]) * (levelY - screenPoints[0][1]) / (double)(screenPoints[1][0] - screenPoints[0][0]) + levelY;
                if (!double.IsNaN(leftEdgeY) && !(leftEdgeY > (double)clientRectangle.Bottom) && !(leftEdgeY < 0.0) && (double)screenPoints[0][0] >= 0.0)
                {
                    billetRects[j] = DrawFibonacciText(gr, ww, clientRectangle.Left + 1, Convert.ToInt32(leftEdgeY) + 4, nText, levelStyle.CaptionFont, levelStyle.CaptionFontColor);
                }
            }
        }
    }

    /// <summary>
    /// Draws the rays and captions first, then the base tool's own drawing on top.
    /// </summary>
    public override void Draw(Graphics gr, ChartWindow ww, ChartRendererDrawingAdvancedParams param)
    {
        DisplayStyle1(gr, ww, param, false);
        base.Draw(gr, ww, param);
    }

    /// <summary>
    /// Highlighted rays are drawn only when selection is allowed, but the anchor points are always
    /// drawn.
    /// </summary>
    protected override void DrawSelection(Graphics gr, ChartWindow ww, ChartRendererDrawingAdvancedParams param)
    {
        if (AllowSelection())
        {
            DisplayStyle1(gr, ww, param, true);
        }
        DrawAllPoints(gr, ww);
    }

    /// <summary>
    /// Rebuilds each enabled ray from the first anchor to its stored far point and hit-tests it. If
    /// no ray is hit, it falls back to the base check.
    /// </summary>
    public override bool IsSelectCheck(int x, int y, Rectangle screenRect)
    {
        FibonacciLevelOptions[] levelsOptions = (dataCacheTool as FibonacciFansDataCacheTool).levelsOptions;
        foreach (FibonacciLevelOptions levelOption in levelsOptions)
        {
            if (levelOption != null && levelOption.IsEnabled && levelOption.screenPoints != null && IsSelectedLineWithRay(new Point(screenPoints[0][0], screenPoints[0][1]), new Point(screenPoints[1][0] + 20*(screenPoints[1][0]-screenPoints[0][0]), levelOption.screenPoints[0]), screenRect, x, y))
            {
                return true;
            }
        }
        return base.IsSelectCheck(x, y, screenRect);
    }

    /// <summary>
    /// The anchor trend line is skipped only for a Fibonacci cache tool whose TrendLineShowed is
    /// false; any other cache tool always draws it.
    /// </summary>
    protected override void DrawGeneralLines(Graphics gr, ChartWindow ww)
    {
        //Рисуем трендлинию только при создании инструмента.
        BaseFibonacciDataCacheTool dc = dataCacheTool as BaseFibonacciDataCacheTool;
        if (dc != null && !dc.TrendLineShowed)
        {
            return;
        }
        DrawGeneralLineWithRay(gr, ww, screenPoints[0][0], screenPoints[0][1], screenPoints[1][0], screenPoints[1][1], dataCacheTool.RayType);
    }
}
