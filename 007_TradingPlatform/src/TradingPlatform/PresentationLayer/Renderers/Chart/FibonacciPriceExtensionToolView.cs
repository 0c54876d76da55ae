/*
 * Draws a Fibonacci price extension from three anchors: each level's price comes from the cache
 * tool, is turned into a screen Y, and is drawn as a horizontal line between bounds taken from the
 * anchors. Bands between neighbouring visible levels are filled, and each level gets a caption
 * billet on the left or right. Draw paints the levels before the base drawing. DrawSelection
 * repaints them with selection styles and then draws the anchor handles. The [left, y, right]
 * triple saved on each level while drawing is what IsSelectCheck tests clicks against, so hit
 * testing uses the geometry of the last drawn frame.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Renderers.Chart.ToolsView;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>
    /// Class that contains the logic for drawing FibonacciPriceExtension in different states.
    /// </summary>
    public class FibonacciPriceExtensionToolView : ToolView
    {
        /// <summary>
        /// Human-readable name for the draw component.
        /// </summary>
        public override string Title => BusinessLayer.Utils.EnumExtensions.GetDescription(BusinessLayer.Chart.DrawingType.FibonacciPriceExtension);

        /// <summary>
        /// Constructs an instance
        /// </summary>
        /// <param name="dcTool"></param>
        public FibonacciPriceExtensionToolView(DataCacheTool dcTool)
            : base(dcTool)
        {
        }

        /// <summary>
        /// Draws drawing item
        /// </summary>
        /// <param name="gr"></param>
        /// <param name="ww"></param>
        /// <param name="isSelection"></param>
        private void DrawFibonacciLevels(Graphics gr, ChartWindow ww, ChartRendererDrawingAdvancedParams param, bool isSelection)
        {
            // The cache tool must be a FibonacciPriceExtensionDataCacheTool, since its members are
            // read below without a null check.
            var tool = dataCacheTool as FibonacciPriceExtensionDataCacheTool;

            var levelsOptions = tool.levelsOptions;

            var points = dataCacheTool.Points;

            var clientRect = ww.ClientRectangle;

            var billetPosOffset = 0;

            var rayType = dataCacheTool.RayType;

            var drawNormalPen = dataCacheTool.Pen;

            var drawSelectedPen = dataCacheTool.PenHighlight;

            var font = dataCacheTool.Font;

            var brush = dataCacheTool.FontColor;

            // One billet slot per level, so billetRects can be indexed by the level index further
            // down.
            BilletsCount = tool.levelsOptions.Length;

            var levels = new double[levelsOptions.Length];
            var values = new List<double>(levelsOptions.Length);

            var startOrderBlockPrice = points[1][1];
            var endOrderBlockPrice = points[0][1];
            // The line length is the horizontal gap between the second and third anchors, and
            // lines run five times that gap from the leftmost of the first two anchors, clamped at
            // the client right edge. Example: anchors at x 100, 140 and 160 give a gap of 20, left
            // 100 and right min(200, client right).
            var rightBound = Math.Abs(screenPoints[2][0] - screenPoints[1][0]);
            var left = Math.Min(screenPoints[0][0], screenPoints[1][0]);
            var right = Math.Min(rightBound * 5 + left, clientRect.Right);

            // When the third anchor shares the second anchor's X, the gap is zero and the line
            // would have no length, so a left, right or double ray stretches that side to the
            // window edge instead.
            if (rightBound == 0 && rayType != DrawingRayType.NoRay)
            {
                if (rayType == DrawingRayType.LeftRay || rayType == DrawingRayType.DoubleRay)
                    left = ww.ClientRectangle.Left;
                if (rayType == DrawingRayType.RightRay || rayType == DrawingRayType.DoubleRay)
                    right = ww.ClientRectangle.Right;
            }

            // Only the main window honours the series data type; other windows use the enum value
            // 0.
            var kind = (ChartCashItemSeriesDataType)(ww.IsMainWindow ? (int)param.EvnorixChart.cashItemSeriesSettings.DataType : 0);

            // The previous visible level's Y and style carry over between iterations for the band
            // fill, so the first visible level never fills.
            int prevScreenCoord = 0;

            BaseFibonacciDataCacheTool.FibLineStyle prevLineStyle = null;

            // Prices are computed for every level, hidden ones included, so values[i] always lines
            // up with levelsOptions[i].
            for (var i = 0; i < levelsOptions.Length; i++)
            {
                values.Add(tool.CalculatePriceByLevel(levelsOptions[i].Level, false));
            }

            for (var level = 0; level < levelsOptions.Length; level++)
            {
                // A hidden level draws nothing and leaves the previous Y and style untouched, so
                // the next band spans from the last visible level. Its additional-info hook still
                // runs.
                if (!IsLevelVisible(levelsOptions[level]))
                {
                    DrawFibLevelAdditionalInfo(gr, ww, param, levelsOptions[level]);
                    continue;
                }

                double price = 0d;

                price = values[level];

                int y = 0;

                // Relative and Log series first pass the price through the matching converter from
                // the chart's series settings, then map it to screen Y. Any other kind leaves y at
                // 0.
                switch (kind)
                {
                    case ChartCashItemSeriesDataType.Absolute:
                        y = (int)ww.PointsConverter.GetScreenY(price);
                        break;
                    case ChartCashItemSeriesDataType.Relative:
                        y = (int)ww.PointsConverter.GetScreenY(param.EvnorixChart.cashItemSeriesSettings.relativeDataConverter.Calculate(price));
                        break;
                    case ChartCashItemSeriesDataType.Log:
                        y = (int)ww.PointsConverter.GetScreenY(param.EvnorixChart.cashItemSeriesSettings.logDataConverter.Calculate(price));
                        break;
                }

                var lineStyle = tool.GetFibLineStyle(isSelection, levelsOptions, level);

                // Only a level strictly inside the client rectangle's vertical range is drawn and
                // gets new screenPoints. A level off screen keeps whatever screenPoints it had
                // before.
                if (y > clientRect.Y && y < clientRect.Bottom)
                {
                    levelsOptions[level].screenPoints = new[] { left, y, right };
                    DrawLineWithRay(gr, ww, left, y, right, y, rayType, lineStyle.LinePen, lineStyle.RayPen, isSelection, dataCacheTool.PenHalo);
                }

                // Bands are painted only in the normal pass. Their horizontal extent reaches the
                // client edges on the sides the ray type opens, and the colour is the previous
                // level's fill brush.
                if (tool.ShowFilledArea && prevLineStyle != null && !isSelection)
                {
                    var leftWithRay = tool.RayType == DrawingRayType.LeftRay || tool.RayType == DrawingRayType.DoubleRay ? clientRect.Left : left;
                    var rightWithRay = tool.RayType == DrawingRayType.RightRay || tool.RayType == DrawingRayType.DoubleRay ? clientRect.Right : right;
                    int top, bottom;
                    // Levels can climb or fall on screen, so the two Ys are ordered into top and
                    // bottom before the rectangle is built.
                    if (prevScreenCoord > y)
                    {
                        top = y;
                        bottom = prevScreenCoord;
                    }
                    else
                    {
                        top = prevScreenCoord;
                        bottom = y;
                    }
                    // The fill is skipped when the band lies wholly outside the client rectangle
                    // on any side.
                    if (!(top > clientRect.Bottom || bottom < clientRect.Top || rightWithRay < clientRect.Left || leftWithRay > clientRect.Right))
                    {
                        var points1 = new[]
                        {
                            new Point(leftWithRay, top),
                            new Point(rightWithRay, top),
                            new Point(rightWithRay, bottom),
                            new Point(leftWithRay, bottom)
                        };
                        DrawingHelper.FillPolygon(gr, prevLineStyle.FillAreaBrush, points1, clientRect);
                    }
                }

                // These are updated even when this level's line was off screen, so a band touching
                // an off-screen level is still filled.
                prevScreenCoord = y;

                prevLineStyle = lineStyle;

                // Leftmost anchor X, pulled in to the client's X when it lies left of it, but
                // never past right. Example: anchors at -50 and 30, client X 0 and right 130 give
                // 0.
                var futureLeft = Math.Min(screenPoints[0][0], screenPoints[1][0]);
                futureLeft = futureLeft > clientRect.X ? futureLeft : (clientRect.X < right ? clientRect.X : right);

                // Captions are skipped in the selection pass and when the first two anchors share
                // a screen Y.
                if (!isSelection && screenPoints[0][1] != screenPoints[1][1])
                {
                    var priceText = dataCacheTool.Symbol.FormatPrice(price);

                    // A caption is laid out while the lines start left of the client's right edge,
                    // or whenever any ray is set.
                    if (futureLeft < clientRect.Right || rayType != DrawingRayType.NoRay)
                    {
                        string str;
                        // The caption text is chosen by the tool's display variant. An unknown
                        // variant gives an empty caption.
                        switch (((FibonacciPriceExtensionDataCacheTool)dataCacheTool).displayVariants)
                        {
                            case DataDisplayVariants.Price:
                                str = priceText;
                                break;
                            case DataDisplayVariants.Percent:
                                str = (FormatFibonacciText(levelsOptions[level].Level, points, dataCacheTool.Symbol.Name) + g.qf.냶냂());
                                break;
                            case DataDisplayVariants.PricePercent:
                                str = (FormatFibonacciText(levelsOptions[level].Level, points, dataCacheTool.Symbol.Name) + g.qf.낗냫()) + priceText + g.qf.냬();
                                break;
                            default:
                                str = string.Empty;
                                break;
                        }

                        Point point = Point.Empty;
                        // The measured text size is used to place the billet beside the line and
                        // to pull it back inside the window.
                        var size = Size.Round(gr.MeasureString(str, lineStyle.CaptionFont));
                        switch (tool.BilletPosition)
                        {
                            case DrawingBilletPosition.FixedLeft:
                            case DrawingBilletPosition.FloatingLeft:
                                // A left billet sits 14 px left of the line start and 5 px above
                                // it. Because && binds before ||, a left or double ray always
                                // snaps it to 4 px from the client's left edge. FloatingLeft also
                                // snaps when the billet would leave the window. Example: left 10
                                // and width 40 give X -44, which snaps to 4. Without a snap,
                                // no-ray and right-ray billets drop below the line by half the
                                // text height plus 4.
                                point = new Point(left - size.Width - 14, y - 5);

                                if ((point.X < ww.ClientRectangle.Left + billetPosOffset)
                                    && tool.BilletPosition == DrawingBilletPosition.FloatingLeft
                                    || (rayType == DrawingRayType.LeftRay || rayType == DrawingRayType.DoubleRay))
                                {
                                    point.X = ww.ClientRectangle.Left + 4 + billetPosOffset;
                                }
                                else if (rayType == DrawingRayType.NoRay || rayType == DrawingRayType.RightRay)
                                {
                                    point.Y += (size.Height / 2 + 4);
                                }

                                // With no ray and the line's right end left of x 0, the caption is
                                // blanked.
                                if (right < 0 && rayType == DrawingRayType.NoRay)
                                    str = string.Empty;


                                break;
                            case DrawingBilletPosition.FixedRight:
                            case DrawingBilletPosition.FloatingRight:
                                // A right billet starts 6 px past the line end. A right or double
                                // ray always pulls it to 14 px plus its width from the client
                                // width. FloatingRight also pulls it back when it would overflow.
                                // Otherwise it drops below the line.
                                point = new Point(right + 6, y - 5);

                                if ((point.X + size.Width + 14 > ww.ClientRectangle.Width)
                                    && tool.BilletPosition == DrawingBilletPosition.FloatingRight
                                    || (rayType == DrawingRayType.RightRay || rayType == DrawingRayType.DoubleRay))
                                {
                                    point.X = ww.ClientRectangle.Width - size.Width - 14;
                                }
                                else if (rayType == DrawingRayType.NoRay || rayType == DrawingRayType.LeftRay)
                                {
                                    point.Y += (size.Height / 2 + 4);
                                }

                                // With no ray and the line starting beyond the client width, the
                                // caption is blanked.
                                if (left > ww.ClientRectangle.Width && rayType == DrawingRayType.NoRay)
                                    str = string.Empty;

                                break;
                        }
                        // The rectangle DrawFibonacciText returns is kept per level in
                        // billetRects.
                        billetRects[level] = DrawFibonacciText(gr, ww, point.X, point.Y, str, lineStyle.CaptionFont, lineStyle.CaptionFontColor);
                    }
                }

                // Runs once for each visible level, after its line, band and caption.
                DrawFibLevelAdditionalInfo(gr, ww, param, levelsOptions[level]);
            }
        }

        /// <summary>
        /// Overridable visibility rule. Drawing and hit testing both call it, so they agree on
        /// which levels exist.
        /// </summary>
        protected virtual bool IsLevelVisible(FibonacciLevelOptions level) => level.IsEnabled;

        /// <summary>
        /// Custom drawing. Example is OrderFlow drawing
        /// </summary>
        /// <param name="gr"></param>
        /// <param name="ww"></param>
        /// <param name="param"></param>
        public override void Draw(Graphics gr, ChartWindow ww, ChartRendererDrawingAdvancedParams param)
        {
            // Levels go first, so whatever the base class draws is painted over them.
            DrawFibonacciLevels(gr, ww, param, false);
            base.Draw(gr, ww, param);
        }

        /// <summary>
        /// Empty extension point, called for both hidden and visible levels.
        /// </summary>
        protected virtual void DrawFibLevelAdditionalInfo(Graphics gr, ChartWindow ww, ChartRendererDrawingAdvancedParams param, FibonacciLevelOptions level)
        { }

        /// <summary>
        /// Draws drawing item with selection
        /// </summary>
        /// <param name="gr"></param>
        /// <param name="ww"></param>
        /// <param name="param"></param>
        protected override void DrawSelection(Graphics gr, ChartWindow ww, ChartRendererDrawingAdvancedParams param)
        {
            // Level lines are repainted with selection styles only when selection is allowed. The
            // anchor handles are drawn either way.
            if (AllowSelection())
                DrawFibonacciLevels(gr, ww, param, true);
            DrawAllPoints(gr, ww);
        }

        protected override void DrawGeneralLines(Graphics gr, ChartWindow ww)
        {
            // When the tool is a BaseFibonacciDataCacheTool with its trend line hidden, no general
            // lines are drawn. The two segments link anchor 0 to 1 and anchor 1 to 2, without
            // rays.
            var tool = dataCacheTool as BaseFibonacciDataCacheTool;
            if (tool != null && !tool.TrendLineShowed)
                return;

            DrawGeneralLineWithRay(gr, ww, screenPoints[0][0], screenPoints[0][1], screenPoints[1][0], screenPoints[1][1], DrawingRayType.NoRay);
            DrawGeneralLineWithRay(gr, ww, screenPoints[1][0], screenPoints[1][1], screenPoints[2][0], screenPoints[2][1], DrawingRayType.NoRay);
        }

        /// <summary>
        /// Called when user drawing tool is being selected
        /// </summary>
        /// <param name="x">X coordinate of point</param>
        /// <param name="y">Y coordinate of point</param> 
        /// <param name="screenRect">Current screen rectangle</param> 
        /// <returns>True if user drawing tool was selected</returns>
        public override bool IsSelectCheck(int x, int y, Rectangle screenRect)
        {
            // The cache tool must be a FibonacciPriceExtensionDataCacheTool here too. Each level
            // is tested as a horizontal segment from its saved left to right at its saved Y.
            var tool = dataCacheTool as FibonacciPriceExtensionDataCacheTool;

            var levelsOptions = tool.levelsOptions;

            foreach (var level in levelsOptions)
            {
                // Hidden levels and levels never drawn (null screenPoints) are skipped.
                if (IsLevelVisible(level) && level.screenPoints != null && IsSelectedLineWithRay(new Point(level.screenPoints[0], level.screenPoints[1]), new Point(level.screenPoints[2], level.screenPoints[1]), screenRect, x, y))
                    return true;
            }

            // If no level line is hit, the base class's own hit test decides.
            if (base.IsSelectCheck(x, y, screenRect))
                return true;

            return false;
        }
    }
}
