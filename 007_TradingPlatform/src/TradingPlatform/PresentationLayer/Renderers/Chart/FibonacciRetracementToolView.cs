/*
 * Draws a Fibonacci retracement between two anchors. Each level's price from the cache tool
 * becomes a screen Y, and the level is drawn as a horizontal line that spans the anchors'
 * horizontal range and may open per-level rays. The steps per level are: draw the line, fill the
 * band to the previous visible level, place a caption billet, then call an overridable hook. Draw
 * paints levels under the base drawing, and DrawSelection repaints them highlighted before the
 * handles. IsSelectCheck tests clicks against the screen triple each level saved while drawing,
 * then against the trend segment between the anchors.
 */
using System;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Renderers.Chart.ToolsView;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>
    /// Class that contains the logic for drawing FibonacciRetracement in different states.
    /// </summary>
    public class FibonacciRetracementToolView : ToolView
    {
        /// <summary>
        /// Human-readable name for the draw component.
        /// </summary>
        public override string Title => BusinessLayer.Utils.EnumExtensions.GetDescription(BusinessLayer.Chart.DrawingType.FibonacciRetracement);

        /// <summary>
        /// Constructs an instance
        /// </summary>
        /// <param name="dataCacheTool"></param>
        public FibonacciRetracementToolView(DataCacheTool dataCacheTool)
            : base(dataCacheTool)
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
            // The cache tool must be a FibonacciRetracementDataCacheTool, because levelsOptions
            // and its methods are used without a null check.
            var tool = dataCacheTool as FibonacciRetracementDataCacheTool;

            var levelsOptions = tool.levelsOptions;

            var points = dataCacheTool.Points;

            var clientRect = ww.ClientRectangle;

            var billetPosOffset = 0;

            var rayType = dataCacheTool.RayType;

            var drawNormalPen = dataCacheTool.Pen;

            var drawSelectedPen = dataCacheTool.PenHighlight;

            var font = dataCacheTool.Font;

            var brush = dataCacheTool.FontColor;

            // billetRects is filled by level index below, so the billet count matches the level
            // count.
            BilletsCount = levelsOptions.Length;

            // The lines span exactly the two anchors' horizontal range, clamped at the client's
            // right edge. Example: anchors at x 300 and 220 give left 220 and right min(300,
            // client right).
            var rightBound = Math.Abs(screenPoints[1][0] - screenPoints[0][0]);
            var left = Math.Min(screenPoints[0][0], screenPoints[1][0]);
            var right = Math.Min(rightBound + left, clientRect.Right);

            // Anchors stacked vertically give a zero-width range, so the chosen ray sides are
            // extended to the window edges.
            if (rightBound == 0 && rayType != DrawingRayType.NoRay)
            {
                if (rayType == DrawingRayType.LeftRay || rayType == DrawingRayType.DoubleRay)
                    left = ww.ClientRectangle.Left;
                if (rayType == DrawingRayType.RightRay || rayType == DrawingRayType.DoubleRay)
                    right = ww.ClientRectangle.Right;
            }

            // The series data type applies only in the main window; other windows take the enum
            // value 0.
            var kind = (ChartCashItemSeriesDataType)(ww.IsMainWindow ? (int)param.EvnorixChart.cashItemSeriesSettings.DataType : 0);

            // State of the last visible level, used to fill the band to the current one. It stays
            // null until one visible level has been processed.
            int prevScreenCoord = 0;

            BaseFibonacciDataCacheTool.FibLineStyle prevLineStyle = null;

            for (var level = 0; level < levelsOptions.Length; level++)
            {
                // A hidden level is skipped without touching the fill state, so bands bridge over
                // it. Its hook is still called.
                if (!IsLevelVisible(levelsOptions[level]))
                {
                    DrawFibLevelAdditionalInfo(gr, ww, param, levelsOptions[level]);
                    continue;
                }

                // The price is computed only for visible levels, from the level value.
                double price = tool.CalculatePriceByLevel(levelsOptions[level].Level, false);

                int y = 0;

                // For Relative and Log data types the price is first mapped through the series
                // converter. If kind matches none of the cases, y stays 0.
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

                // Lines, and new screenPoints, are produced only for Ys strictly between the
                // client top and bottom.
                if (y > clientRect.Y && y < clientRect.Y + clientRect.Height)
                {
                    var fibLeft = left;
                    var fibRight = right;

                    // A level with its own rays reaches the client left and/or right edge on the
                    // enabled sides. The widened ends are saved so that clicks on the extension
                    // also select the tool.
                    if (levelsOptions[level].WithLeftRightRays)
                    {
                        fibLeft = levelsOptions?[level].IsLeftRayEnabled ?? false ? clientRect.Left : fibLeft;
                        fibRight = levelsOptions?[level].IsRightRayEnabled ?? false ? clientRect.Right : fibRight;
                    }

                    levelsOptions[level].screenPoints = new[] { fibLeft, y, fibRight };
                    DrawLineWithRay(gr, ww, fibLeft, y, fibRight, y, rayType, lineStyle.LinePen, lineStyle.RayPen, isSelection, dataCacheTool.PenHalo);
                }

                // Band fills use the shared left and right widened by the tool's ray type, not a
                // level's own rays, and they are skipped in the selection pass. Each band takes
                // the previous level's fill brush.
                if (tool.ShowFilledArea && prevLineStyle != null && !isSelection)
                {
                    var leftWithRay = tool.RayType == DrawingRayType.LeftRay || tool.RayType == DrawingRayType.DoubleRay ? clientRect.Left : left;
                    var rightWithRay = tool.RayType == DrawingRayType.RightRay || tool.RayType == DrawingRayType.DoubleRay ? clientRect.Right : right;
                    int top, bottom;

                    // The Ys are put in top-to-bottom order, whichever way the levels run.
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

                    // No polygon is filled when the band lies fully outside the client area.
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

                // The caption test uses the leftmost anchor X, moved to the client's X when it is
                // further left, but not beyond right.
                var futureLeft = Math.Min(screenPoints[0][0], screenPoints[1][0]);
                futureLeft = futureLeft > clientRect.X ? futureLeft : (clientRect.X < right ? clientRect.X : right);

                // No captions are drawn when selecting, or when both anchors have the same screen
                // Y.
                if (!isSelection && screenPoints[0][1] != screenPoints[1][1])
                {
                    var priceText = dataCacheTool.Symbol.FormatPrice(price);

                    // A caption is laid out if the line starts before the client right edge or a
                    // ray is set.
                    if (futureLeft < clientRect.Right || rayType != DrawingRayType.NoRay)
                    {
                        string str;
                        // Price, percent or both make up the text, depending on the tool's display
                        // variant. Any other variant yields an empty string.
                        switch (((FibonacciRetracementDataCacheTool)dataCacheTool).displayVariants)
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
                        var size = Size.Round(gr.MeasureString(str, lineStyle.CaptionFont));
                        switch (tool.BilletPosition)
                        {
                            case DrawingBilletPosition.FixedLeft:
                            case DrawingBilletPosition.FloatingLeft:
                                // Default left placement is 14 px before the line start and 5 px
                                // up. Left and double rays always force X to client left plus 4,
                                // because && groups before ||. FloatingLeft does the same when the
                                // billet overflows. Example: left 30 and text width 50 give X -34,
                                // which a floating billet moves to 4. A billet that is not moved
                                // drops by half its height plus 4 for no ray or a right ray.
                                point = new Point(left - size.Width - 14, y - 5);

                                if ((point.X < ww.ClientRectangle.Left + billetPosOffset)
                                    && tool.BilletPosition == DrawingBilletPosition.FloatingLeft
                                    || (rayType == DrawingRayType.LeftRay || rayType == DrawingRayType.DoubleRay))
                                {
                                    point.X = clientRect.Left + 4 + billetPosOffset;
                                }
                                else if (rayType == DrawingRayType.NoRay || rayType == DrawingRayType.RightRay)
                                {
                                    point.Y += (size.Height / 2 + 4);
                                }

                                // The caption is emptied when there is no ray and the line ends
                                // left of x 0.
                                if (right < 0 && rayType == DrawingRayType.NoRay)
                                    str = string.Empty;

                                break;
                            case DrawingBilletPosition.FixedRight:
                            case DrawingBilletPosition.FloatingRight:
                                // Default right placement is 6 px after the line end. Right and
                                // double rays always move it to width minus text width minus 14.
                                // FloatingRight does so only on overflow. Otherwise it drops below
                                // the line for no ray or a left ray.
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

                                // The caption is emptied when there is no ray and the line starts
                                // past the client width.
                                if (left > ww.ClientRectangle.Width && rayType == DrawingRayType.NoRay)
                                    str = string.Empty;

                                break;
                        }

                        // The drawn caption's rectangle is stored at this level's index.
                        billetRects[level] = DrawFibonacciText(gr, ww, point.X, point.Y, str, lineStyle.CaptionFont, lineStyle.CaptionFontColor);
                    }
                }

                // Updated after the caption, and even when the line was off screen, so later bands
                // still reach this level.
                prevScreenCoord = y;
                prevLineStyle = lineStyle;

                DrawFibLevelAdditionalInfo(gr, ww, param, levelsOptions[level]);
            }
        }

        /// <summary>
        /// Default visibility is the level's IsEnabled flag. Both drawing and hit testing go
        /// through it.
        /// </summary>
        protected virtual bool IsLevelVisible(FibonacciLevelOptions level) => level.IsEnabled;
        /// <summary>
        /// Overridable hook with an empty default, invoked for every level whether shown or hidden.
        /// </summary>
        protected virtual void DrawFibLevelAdditionalInfo(Graphics gr, ChartWindow ww, ChartRendererDrawingAdvancedParams param, FibonacciLevelOptions level)
        { }

        /// <summary>
        /// Custom drawing. Example is OrderFlow drawing
        /// </summary>
        /// <param name="gr"></param>
        /// <param name="ww"></param>
        /// <param name="param"></param>
        public override void Draw(Graphics gr, ChartWindow ww, ChartRendererDrawingAdvancedParams param)
        {
            // Levels are drawn before the base content, which paints over them.
            DrawFibonacciLevels(gr, ww, param, false);
            base.Draw(gr, ww, param);
        }

        /// <summary>
        /// Draws drawing item with selection
        /// </summary>
        /// <param name="gr"></param>
        /// <param name="ww"></param>
        /// <param name="param"></param>
        protected override void DrawSelection(Graphics gr, ChartWindow ww, ChartRendererDrawingAdvancedParams param)
        {
            // The highlighted level pass depends on AllowSelection, while the point handles are
            // always drawn.
            if (AllowSelection())
                DrawFibonacciLevels(gr, ww, param, true);
            DrawAllPoints(gr, ww);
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
            // Hidden levels and levels not yet drawn (null screenPoints) are skipped.
            foreach (var level in (dataCacheTool as FibonacciRetracementDataCacheTool).levelsOptions)
            {
                if (IsLevelVisible(level) && level.screenPoints != null && IsSelectedLineWithRay(new Point(level.screenPoints[0], level.screenPoints[1]), new Point(level.screenPoints[2], level.screenPoints[1]), screenRect, x, y)) { return true; }
            }
            // Otherwise the click selects the tool when CalcDistanceSqrFromPointToSection,
            // measured from the click to the segment between the two anchors, returns at most
            // HitTestSize.
            if (ChartMath.CalcDistanceSqrFromPointToSection(screenPoints[0], screenPoints[1], x, y) <= dataCacheTool.HitTestSize)
                return true;

            return false;
        }

        protected override void DrawGeneralLines(Graphics gr, ChartWindow ww)
        {
            // A BaseFibonacciDataCacheTool with TrendLineShowed off hides the trend segment. A
            // tool of any other type still draws it.
            var tool = dataCacheTool as BaseFibonacciDataCacheTool;
            if (tool != null && !tool.TrendLineShowed)
                return;

            DrawGeneralLineWithRay(gr, ww, screenPoints[0][0], screenPoints[0][1], screenPoints[1][0], screenPoints[1][1], DrawingRayType.NoRay);
        }
    }
}
