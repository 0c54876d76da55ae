/*
 * Draws a crosshair tool: a vertical and a horizontal line through a single point, each spanning
 * the drawing clip area and each with an optional billet label. The vertical label shows the open
 * time of the bar at the point's X, and the horizontal label shows its price in the chart's data
 * type; either can be replaced by or combined with custom text. The bar time is cached in utcTime
 * and fetched again only after ProcessNewPosition or UpdateAdditionalPoints sets
 * _needUpdateUtcTime. Time zone conversion runs on every draw. Billet slot 0 holds the vertical
 * label and slot 1 the horizontal label.
 */
using System;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using Strings = TradingPlatform.PresentationLayer.Plugins.Strings;
using TradingPlatform.PresentationLayer.Utility;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public class CrossLineToolView : ToolView
    {
        /// <summary>
        /// Typed data object holding label visibility, format, alignment, rotation and custom text;
        /// the as-cast leaves it null when the tool is not a CrossLineDataCacheTool.
        /// </summary>
        CrossLineDataCacheTool toolTyped;

        /// <summary>
        /// Open time of the bar under the point, in UTC, cached between draws.
        /// </summary>
        private DateTime utcTime;
        /// <summary>
        /// Starts true, so the first Value-format vertical label fetches the bar time.
        /// </summary>
        private bool _needUpdateUtcTime;
        private const string NOT_AVAILABLE = "N/A";
        /// <summary>
        /// If the point is at or beyond about 1e9 pixels on either axis, drawing is skipped
        /// entirely.
        /// </summary>
        private const double MAX_COORDINATE = 9.999999999999999e+08;

        public CrossLineToolView(DataCacheTool tool)
            : base(tool)
        {
            toolTyped = tool as CrossLineDataCacheTool;
            _needUpdateUtcTime = true;
            // Two billets: slot 0 for the vertical label, slot 1 for the horizontal label.
            BilletsCount = 2;
        }

        public override string Title => Strings.CrossLine;

        public override void Draw(Graphics gr, ChartWindow ww, ChartRendererDrawingAdvancedParams param)
        {
            try
            {
                if (screenPoints[0][0] >= MAX_COORDINATE || screenPoints[0][1] >= MAX_COORDINATE ||
                    screenPoints[0][0] <= -MAX_COORDINATE || screenPoints[0][1] <= -MAX_COORDINATE)
                    return;
                // Labels need param to reach the chart, instrument and time zone, so nothing is
                // drawn without it.
                if (param == null)
                    return;

                DrawVerticalLine(gr, ww, param);
                DrawHorizontalLine(gr, ww, param);

                // Any exception raised while drawing is swallowed, so the tool can be left undrawn
                // or partly drawn for that frame.
                base.Draw(gr, ww, param);
            }
            catch{}
        }

        private void DrawVerticalLine(Graphics gr, ChartWindow ww, ChartRendererDrawingAdvancedParams param)
        {
            // The line runs the full height of the current clip bounds rather than the client
            // rectangle.
            gr.DrawLine(dataCacheTool.Pen, screenPoints[0][0], gr.ClipBounds.Top, screenPoints[0][0], gr.ClipBounds.Bottom);

            if (toolTyped.VerticalShowLabel)
            {
                var verticalText = GetFormattedVerticalLineLabel(ww, param, toolTyped.VerticalLabelDataFormat);
                var posX = screenPoints[0][0];

                var rect = ww.ClientRectangle;
                // The billet is positioned against a vertical span from the client top to the
                // client bottom at the line's X.
                DrawVerticalBillet(gr, verticalText, posX, rect.Top, posX, rect.Bottom);
            }
        }

        private void DrawHorizontalLine(Graphics gr, ChartWindow ww, ChartRendererDrawingAdvancedParams param)
        {
            gr.DrawLine(dataCacheTool.Pen, gr.ClipBounds.Left, screenPoints[0][1], gr.ClipBounds.Right, screenPoints[0][1]);

            if (toolTyped.HorizontalShowLabel)
            {
                string horizontalText = GetFormattedHorizontalLineLabel(ww, param, toolTyped.HorizontalLabelDataFormat);

                var posX = screenPoints[0][0];
                var posY = screenPoints[0][1];
                var rect = ww.ClientRectangle;
                // The horizontal span runs from the point's X to the client's right edge, so Left
                // and Center alignments are measured from the point rather than from the window's
                // left edge.
                DrawHorizontalBillet(gr, horizontalText, posX, posY, rect.Right, posY);
            }
        }

        protected override void DrawSelectedLine(Graphics gr, ChartWindow ww, int x1, int y1, int x2, int y2)
        {
            var rect = ww.ClientRectangle;
            // y1 and y2 are ignored, so the selection highlight covers the full client height.
            base.DrawSelectedLine(gr, ww, x1, rect.Top, x2, rect.Bottom);
        }

        public override void ProcessNewPosition(ChartWindow window, double x, double y, ChartCashItemSeries cashItemSeries = null)
        {
            base.ProcessNewPosition(window, x, y, cashItemSeries);
            // Moving the point can change the bar under it, so the cached bar time is invalidated.
            _needUpdateUtcTime = true;
        }

        internal override void UpdateAdditionalPoints(ChartWindow window, int x, ChartCashItemSeries cashItemSeries = null)
        {
            base.UpdateAdditionalPoints(window, x, cashItemSeries);
            // Recomputed points can map to a different bar, so the cache is invalidated here too.
            _needUpdateUtcTime = true;
        }

        public override bool IsSelectCheck(int x, int y, Rectangle screenRect)
        {
            // Squared distances are taken to two lines: a vertical one from y 0 to the screen
            // height, and a horizontal one from the point's X to the screen width. Each is
            // compared directly with HitTestSize.
            var verticalLineDist = ChartMath.CalcDistanceSqrFromPointToLine(new int[] { screenPoints[0][0], 0 }, new int[] { screenPoints[0][0], screenRect.Height }, x, y);
            var horizontalLineDist = ChartMath.CalcDistanceSqrFromPointToLine(new int[] { screenPoints[0][0], screenPoints[0][1] }, new int[] { screenRect.Width, screenPoints[0][1] }, x, y);
            return verticalLineDist <= dataCacheTool.HitTestSize || horizontalLineDist <= dataCacheTool.HitTestSize;
        }
        protected void DrawVerticalBillet(Graphics gr, string text, float startPointX, float startPointY, float endPointX, float endPointY)
        {
            var point = new Point();
            var strSize = gr.MeasureString(text, dataCacheTool.Font);
            // Rotation picks the layout; any other rotation value draws nothing and leaves billet
            // slot 0 unchanged.
            switch (toolTyped.VerticalLabelRotation)
            {
                case LabelBasedLineDataCacheTool.LineLabelRotation.Horizontal:
                    #region Horizontals

                    // The row sets Y: top rows start 3 pixels below the span start, middle rows
                    // centre the text on the span, and bottom rows end 3 pixels above the span
                    // end.
                    switch (toolTyped.VerticalLabelAlignment)
                    {
                        case LabelBasedLineDataCacheTool.LineLabelPosition.TopLeft:
                        case LabelBasedLineDataCacheTool.LineLabelPosition.TopCenter:
                        case LabelBasedLineDataCacheTool.LineLabelPosition.TopRight:
                            point.Y = (int)startPointY + 3;
                            break;
                        case LabelBasedLineDataCacheTool.LineLabelPosition.MiddleLeft:
                        case LabelBasedLineDataCacheTool.LineLabelPosition.MiddleCenter:
                        case LabelBasedLineDataCacheTool.LineLabelPosition.MiddleRight:
                            point.Y = (int)((startPointY + endPointY) / 2f - strSize.Height / 2f);
                            break;
                        case LabelBasedLineDataCacheTool.LineLabelPosition.BottomLeft:
                        case LabelBasedLineDataCacheTool.LineLabelPosition.BottomCenter:
                        case LabelBasedLineDataCacheTool.LineLabelPosition.BottomRight:
                            point.Y = (int)(endPointY - strSize.Height) - 3;
                            break;
                        default:
                            // An unknown alignment returns before anything is drawn.
                            return;
                    }

                    // The column sets X. For a vertical line the start and end X are equal, so
                    // Left puts the text's right edge 8 pixels left of the line, Center centres
                    // the text on the line, and Right starts 3 pixels to its right.
                    switch (toolTyped.VerticalLabelAlignment)
                    {
                        case LabelBasedLineDataCacheTool.LineLabelPosition.TopLeft:
                        case LabelBasedLineDataCacheTool.LineLabelPosition.MiddleLeft:
                        case LabelBasedLineDataCacheTool.LineLabelPosition.BottomLeft:
                            point.X = (int)(endPointX - strSize.Width) - 8;
                            break;
                        case LabelBasedLineDataCacheTool.LineLabelPosition.TopCenter:
                        case LabelBasedLineDataCacheTool.LineLabelPosition.MiddleCenter:
                        case LabelBasedLineDataCacheTool.LineLabelPosition.BottomCenter:
                            point.X = (int)((endPointX + startPointX) / 2f - strSize.Width / 2f);
                            break;
                        case LabelBasedLineDataCacheTool.LineLabelPosition.TopRight:
                        case LabelBasedLineDataCacheTool.LineLabelPosition.MiddleRight:
                        case LabelBasedLineDataCacheTool.LineLabelPosition.BottomRight:
                            point.X = (int)startPointX + 3;
                            break;
                        default:
                            return;
                    }

                    billetRects[0] = DrawBilletWithText(gr, text, dataCacheTool.Font, point);
                    break;

                #endregion Horizontals

                case LabelBasedLineDataCacheTool.LineLabelRotation.Vertical:

                    #region Verticals

                    switch (toolTyped.VerticalLabelAlignment)
                    {
                        case LabelBasedLineDataCacheTool.LineLabelPosition.TopLeft:
                        case LabelBasedLineDataCacheTool.LineLabelPosition.TopCenter:
                        case LabelBasedLineDataCacheTool.LineLabelPosition.TopRight:
                            // For vertical text the measured string width runs along Y, so top
                            // placement puts the anchor a full text width plus 3 pixels below the
                            // span start.
                            point.Y = (int)(startPointY + strSize.Width) + 3;
                            break;
                        case LabelBasedLineDataCacheTool.LineLabelPosition.MiddleLeft:
                        case LabelBasedLineDataCacheTool.LineLabelPosition.MiddleCenter:
                        case LabelBasedLineDataCacheTool.LineLabelPosition.MiddleRight:
                            // Middle placement puts the anchor half a text width below the span
                            // centre.
                            point.Y = (int)((startPointY + endPointY) / 2f + strSize.Width / 2f);
                            break;
                        case LabelBasedLineDataCacheTool.LineLabelPosition.BottomLeft:
                        case LabelBasedLineDataCacheTool.LineLabelPosition.BottomCenter:
                        case LabelBasedLineDataCacheTool.LineLabelPosition.BottomRight:
                            // Bottom placement anchors 3 pixels above the span end.
                            point.Y = (int)endPointY - 3;
                            break;
                        default:
                            return;
                    }

                    switch (toolTyped.VerticalLabelAlignment)
                    {
                        case LabelBasedLineDataCacheTool.LineLabelPosition.TopLeft:
                        case LabelBasedLineDataCacheTool.LineLabelPosition.MiddleLeft:
                        case LabelBasedLineDataCacheTool.LineLabelPosition.BottomLeft:
                            // The measured height now runs along X: Left offsets the anchor by the
                            // text height plus 6 pixels to the left of the line, Center straddles
                            // the line, and Right starts 3 pixels to its right.
                            point.X = (int)(startPointX - strSize.Height) - 6;
                            break;
                        case LabelBasedLineDataCacheTool.LineLabelPosition.TopCenter:
                        case LabelBasedLineDataCacheTool.LineLabelPosition.MiddleCenter:
                        case LabelBasedLineDataCacheTool.LineLabelPosition.BottomCenter:
                            point.X = (int)(endPointX - strSize.Height / 2f);
                            break;
                        case LabelBasedLineDataCacheTool.LineLabelPosition.TopRight:
                        case LabelBasedLineDataCacheTool.LineLabelPosition.MiddleRight:
                        case LabelBasedLineDataCacheTool.LineLabelPosition.BottomRight:
                            point.X = (int)endPointX + 3;
                            break;
                        default:
                            return;
                    }

                    // The text is drawn rotated by 270 degrees about the computed point.
                    billetRects[0] = DrawBilletWithText(gr, text, dataCacheTool.Font, point, 270, point);
                    break;

                #endregion Verticals
            }
        }

        protected void DrawHorizontalBillet(Graphics gr, string text, float startPointX, float startPointY, float endPointX, float endPointY)
        {
            var point = new Point();

            var strSize = gr.MeasureString(text, toolTyped.Font);

            // For a horizontal line the start and end Y are equal: Top places the text 6 pixels
            // above the line, Middle centres it vertically on the line, and Bottom places it 3
            // pixels below.
            switch (toolTyped.HorizontalLabelAlignment)
            {
                case LabelBasedLineDataCacheTool.LineLabelPosition.TopLeft:
                case LabelBasedLineDataCacheTool.LineLabelPosition.TopCenter:
                case LabelBasedLineDataCacheTool.LineLabelPosition.TopRight:
                    point.Y = (int)(endPointY - strSize.Height) - 6;
                    break;
                case LabelBasedLineDataCacheTool.LineLabelPosition.MiddleLeft:
                case LabelBasedLineDataCacheTool.LineLabelPosition.MiddleCenter:
                case LabelBasedLineDataCacheTool.LineLabelPosition.MiddleRight:
                    point.Y = (int)((startPointY + endPointY) / 2f - strSize.Height / 2f);
                    break;
                case LabelBasedLineDataCacheTool.LineLabelPosition.BottomLeft:
                case LabelBasedLineDataCacheTool.LineLabelPosition.BottomCenter:
                case LabelBasedLineDataCacheTool.LineLabelPosition.BottomRight:
                    point.Y = (int)endPointY + 3;
                    break;
                default:
                    return;
            }

            // Left starts 2 pixels right of the point, Center centres the text between the point
            // and the right edge, and Right ends 8 pixels before the edge. With the point at X
            // 200, the edge at 800 and a 60-pixel text, Center gives X 470.
            switch (toolTyped.HorizontalLabelAlignment)
            {
                case LabelBasedLineDataCacheTool.LineLabelPosition.TopLeft:
                case LabelBasedLineDataCacheTool.LineLabelPosition.MiddleLeft:
                case LabelBasedLineDataCacheTool.LineLabelPosition.BottomLeft:
                    point.X = (int)startPointX + 2;
                    break;
                case LabelBasedLineDataCacheTool.LineLabelPosition.TopCenter:
                case LabelBasedLineDataCacheTool.LineLabelPosition.MiddleCenter:
                case LabelBasedLineDataCacheTool.LineLabelPosition.BottomCenter:
                    point.X = (int)((endPointX + startPointX) / 2f - strSize.Width / 2f);
                    break;
                case LabelBasedLineDataCacheTool.LineLabelPosition.TopRight:
                case LabelBasedLineDataCacheTool.LineLabelPosition.MiddleRight:
                case LabelBasedLineDataCacheTool.LineLabelPosition.BottomRight:
                    point.X = (int)(endPointX - strSize.Width) - 8;
                    break;
                default:
                    return;
            }

            // Slot 1 holds the horizontal label's billet.
            billetRects[1] = DrawBilletWithText(gr, text, toolTyped.Font, point);
        }

        protected string GetFormattedVerticalLineLabel(ChartWindow ww, ChartRendererDrawingAdvancedParams param, LabelBasedLineDataCacheTool.LineLabelDataFormat format)
        {
            switch (format)
            {
                case LabelBasedLineDataCacheTool.LineLabelDataFormat.Value:
                    // The bar time is fetched only when the cache is stale, because it needs a bar
                    // index lookup and a series query.
                    if (_needUpdateUtcTime)
                    {
                        // GetBarIndex maps the point's X data value to a bar index, which is
                        // truncated to int for GetTime.
                        var price = ww.PointsConverter.GetBarIndex(dataCacheTool.Points[0][0]);
                        long openTime = 0;
                        long closeTime = 0;
                        param.EvnorixChart.MainCashItemSeries.GetTime((int)price, ref openTime, ref closeTime);

                        // openTime is read as DateTime ticks. If GetTime leaves it at 0, the date
                        // falls in year 1, and a converted year of 1 or less is shown as N/A.
                        utcTime = new DateTime(openTime, DateTimeKind.Utc);
                        _needUpdateUtcTime = false;
                    }

                    // Conversion runs on every call, so a change of the chart's time zone shows
                    // without refetching the bar time.
                    var time = Core.Instance.TimeUtils.ConvertFromUTCToTimeZone(utcTime, param.EvnorixChart.CurrentTimeZone);
                    if (time.Year <= 1)
                        return NOT_AVAILABLE;
                    return param.EvnorixChart.Model.Aggregation.FormatTime(time);
                case LabelBasedLineDataCacheTool.LineLabelDataFormat.CustomText:
                    return toolTyped.VerticalCustomText;
                case LabelBasedLineDataCacheTool.LineLabelDataFormat.ValueAndCustomText:
                    // Composite formats recurse with Value and join the parts with a newline; this
                    // format appends the custom text even when it is empty.
                    return GetFormattedVerticalLineLabel(ww, param, LabelBasedLineDataCacheTool.LineLabelDataFormat.Value) + Environment.NewLine + toolTyped.VerticalCustomText;
                case LabelBasedLineDataCacheTool.LineLabelDataFormat.CustomTextAndValue:
                    // With no custom text, this format falls back to the value alone instead of
                    // producing a leading newline.
                    if (string.IsNullOrEmpty(toolTyped.VerticalCustomText))
                        return GetFormattedVerticalLineLabel(ww, param, LabelBasedLineDataCacheTool.LineLabelDataFormat.Value);
                    else
                        return toolTyped.VerticalCustomText + Environment.NewLine + GetFormattedVerticalLineLabel(ww, param, LabelBasedLineDataCacheTool.LineLabelDataFormat.Value);
                default:
                    return Strings.population;
            }
        }

        protected string GetFormattedHorizontalLineLabel(ChartWindow ww, ChartRendererDrawingAdvancedParams param, LabelBasedLineDataCacheTool.LineLabelDataFormat format)
        {
            switch (format)
            {
                case LabelBasedLineDataCacheTool.LineLabelDataFormat.Value:
                    string value = string.Empty;
                    // Only the main window uses the chart's series data type; other windows always
                    // format the price as Absolute.
                    switch (ww.IsMainWindow ? param.EvnorixChart.cashItemSeriesSettings.DataType : ChartCashItemSeriesDataType.Absolute)
                    {
                        case ChartCashItemSeriesDataType.Absolute:
                            // Absolute prices are rounded to the instrument's tick size before
                            // formatting.
                            var price = param.EvnorixChart.Instrument.RoundPriceToTickSize(dataCacheTool.Points[0][1]);
                            value = param.EvnorixChart.Instrument.FormatPrice(price);
                            break;
                        case ChartCashItemSeriesDataType.Relative:
                            // Relative values pass through the converter and print with four
                            // decimals plus a percent sign, so 1.5 becomes 1.5000%.
                            value = param.EvnorixChart.cashItemSeriesSettings.relativeDataConverter.Calculate(dataCacheTool.Points[0][1]).ToString("F4") + "%";
                            break;
                        case ChartCashItemSeriesDataType.Log:
                            // Log series show no price text, so a Value-format label is empty.
                            value = string.Empty;
                            break;
                    }
                    return value;
                case LabelBasedLineDataCacheTool.LineLabelDataFormat.CustomText:
                    return toolTyped.HorizontalCustomText;
                case LabelBasedLineDataCacheTool.LineLabelDataFormat.ValueAndCustomText:
                    // Same composition rule as the vertical label: Value first, then a newline and
                    // the custom text, even if the custom text is empty.
                    return GetFormattedHorizontalLineLabel(ww, param, LabelBasedLineDataCacheTool.LineLabelDataFormat.Value) + Environment.NewLine + toolTyped.HorizontalCustomText;
                case LabelBasedLineDataCacheTool.LineLabelDataFormat.CustomTextAndValue:
                    if (string.IsNullOrEmpty(toolTyped.HorizontalCustomText))
                        return GetFormattedHorizontalLineLabel(ww, param, LabelBasedLineDataCacheTool.LineLabelDataFormat.Value);
                    else
                        return toolTyped.HorizontalCustomText + Environment.NewLine + GetFormattedHorizontalLineLabel(ww, param, LabelBasedLineDataCacheTool.LineLabelDataFormat.Value);
                default:
                    return Strings.population;
            }
        }
    }
}
