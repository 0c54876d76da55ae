/*
 * Draws a horizontal line at the first anchor's level, running to the right edge and reaching the
 * left edge too when LeftRay is set. It adds an optional text billet and price marker, and
 * hit-tests along the same span. Draw picks the highlight state, and DrawHorizontalLine chooses
 * pens and ray type. It then passes the text from PrepareText and GetFormattedLabel to DrawBillet,
 * which keeps the billet rectangle in billetRects[0]. CalculatePosForBillet is a separate static
 * helper that maps a billet position option to label coordinates.
 */
using System;
using System.Drawing;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Interfaces;
using TradingPlatform.PresentationLayer.Renderers;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>
    ///     HorizontalLine tool render instance
    /// </summary>
    public class HorizontalLineToolView : LineBasedToolView
    {
        /// <inheritdoc />
        public override string Title => g.qf.냴넑();

        /// <summary>
        ///     Hold the horizontal right distance in pixel to floating billet parameter.
        /// </summary>
        protected int floatingRightDeltaX = 7;

        /// <summary>
        ///     Constructs a graphical representation of a HorizontalLine object
        /// </summary>
        /// <param name="tool">Data cache tool</param>
        public HorizontalLineToolView(DataCacheTool tool) : base(tool)
        {
            // One billet, whose rectangle DrawBillet stores in billetRects[0].
            BilletsCount = 1;
        }

        /// <inheritdoc />
        public override bool IsSelectCheck(int x, int y, Rectangle screenRect)
        {
            // Tests from the anchor to the right edge of screenRect at the anchor's height,
            // extended left when LeftRay is set, matching the drawn line.
            DrawingRayType rayType = (dataCacheTool as HorizontalLineDataCacheTool).LeftRay ? DrawingRayType.LeftRay : DrawingRayType.NoRay;

            if (IsSelectedLineWithRay(new Point(screenPoints[0][0], screenPoints[0][1]), new Point(screenRect.Right, screenPoints[0][1]), rayType, screenRect, x, y))
            {
                return true;
            }

            return false;
        }

        private void DrawHorizontalLine(Graphics gr, ChartWindow ww, ChartRendererDrawingAdvancedParams param, bool highlight)
        {
            Rectangle clientRect = ww.ClientRectangle;
            var tool = dataCacheTool as HorizontalLineDataCacheTool;

            // Hover wins over highlight, so a hovered line uses the hover pens even while
            // selected.
            var pen = tool.IsHovered ? tool.PenHover : highlight ? tool.PenHighlight : tool.Pen;
            Pen penRay = tool.IsHovered ? tool.PenRayHover : highlight ? tool.PenRayHighlight : tool.PenRay;
            DrawingRayType rayType = tool.LeftRay ? DrawingRayType.LeftRay : DrawingRayType.NoRay;

            int x1 = screenPoints[0][0];
            int y1 = screenPoints[0][1];
            // rayType here is only LeftRay or NoRay, so x2, where the billet starts, is the
            // client's left edge with a left ray and the anchor's x otherwise.
            int x2 = (rayType == DrawingRayType.LeftRay || rayType == DrawingRayType.DoubleRay) ? clientRect.Left : x1;
            int x3 = clientRect.Right;
            int y3 = y1;

            // The line is drawn before the check below, so it still appears when the label and
            // marker are skipped.
            DrawLineWithRay(gr, ww, x1, y1, x3, y3, rayType, pen, penRay, highlight, dataCacheTool.PenHalo);

            // Label and marker are skipped when the line's height lies outside the client area or
            // the billet span would start at or right of its right edge.
            if (clientRect.Top > y1 || clientRect.Bottom < y1 || clientRect.Right <= x2)
                return;

            if (tool.ShowLabel)
            {
                string text = PrepareText(ww, param, tool);
                // The billet is drawn only if the anchor is left of the client width, unless a
                // left ray makes the line visible from the left edge.
                if (x1 < ww.ClientRectangle.Width || rayType == DrawingRayType.LeftRay)
                {
                    DrawBillet(gr, text, x2, y1, x3, y3, tool);
                }
            }

            if (tool.ShowPriceMarker)
            {
                // The price marker always uses the Value format, whatever format the label uses.
                // It is added to param.DrawPointers rather than drawn here.
                param.DrawPointers.Add(new DrawPricePointer(DrawPricePointerTypeEnum.Indicator, tool.Points[0][1], tool.LineSolidBrush, null, GetFormattedLabel(ww, param, LabelBasedLineDataCacheTool.LineLabelDataFormat.Value), null, null, null, -1, -1));
            }
        }

        /// <summary>
        ///     Calculate the positions to the billets.
        /// </summary>
        /// <param name="gr">The graphics.</param>
        /// <param name="ww">The window.</param>
        /// <param name="clientRect">The client rectangle.</param>
        /// <param name="billetPosition">The billet position.</param>
        /// <param name="text">The text of the billet.</param>
        /// <param name="rayType">The ray type.</param>
        /// <param name="dataCacheToolfont">The data cache tool font to use to measure the text width.</param>
        /// <param name="screenPoints00">The Right point abscissa.</param>
        /// <param name="screenPoints01">The Left point ordinate.</param>
        /// <param name="fixedRightPointDistance">The fixed billet right distance point in pixels.</param>
        /// <param name="floatingRightDeltaX">The floating billet right distance in pixels.</param>
        /// <param name="posX">The result position x.</param>
        /// <param name="posY">The result position y.</param>
        protected static void CalculatePosForBillet(Graphics gr, ChartWindow ww, Rectangle clientRect, DrawingBilletPosition billetPosition, string text, DrawingRayType rayType, Font dataCacheToolfont, int screenPoints00, int screenPoints01, int fixedRightPointDistance, int floatingRightDeltaX, out int posX, out int posY)
        {
            posX = 0;
            posY = 0;
            // Every branch puts the label's top its text height plus 6 px above the line. An
            // unlisted position leaves (0, 0).
            switch (billetPosition)
            {
                case DrawingBilletPosition.FixedRight:
                    posY = screenPoints01 - (int)gr.MeasureString(text, dataCacheToolfont).Height - 6;
                    // A non-positive distance becomes the gap between the anchor and a spot the
                    // text width plus 11 px inside the right edge. With anchor x 100, right edge
                    // 800 and width 60, that gives |100 - 729| = 629 and posX 729. Because of the
                    // absolute value, an anchor at 750 gives 771 instead. The argument is passed
                    // by value, so the change stays local.
                    if (fixedRightPointDistance <= 0)
                    {
                        fixedRightPointDistance = Math.Abs(screenPoints00 - (clientRect.Right - (int)gr.MeasureString(text, dataCacheToolfont).Width - 11));
                    }

                    posX = screenPoints00 + fixedRightPointDistance;
                    break;
                case DrawingBilletPosition.FloatingRight:
                    // Ignores the anchor's x. With right edge 800, text width 60 and delta 7, posX
                    // is 733.
                    posX = clientRect.Right - (int)gr.MeasureString(text, dataCacheToolfont).Width - floatingRightDeltaX;
                    posY = screenPoints01 - (int)gr.MeasureString(text, dataCacheToolfont).Height - 6;
                    break;
                case DrawingBilletPosition.FloatingLeft:
                    var leftBoudary = 0;
                    // An anchor left of 0 pins the label 3 px from x 0. With a left or double ray
                    // it sits 3 px inside the client's left edge; otherwise it sits at the
                    // anchor's x.
                    if (screenPoints00 < 0)
                    {
                        posX = leftBoudary + 3;
                        posY = screenPoints01 - (int)gr.MeasureString(text, dataCacheToolfont).Height - 6;
                        break;
                    }

                    if (rayType == DrawingRayType.LeftRay || rayType == DrawingRayType.DoubleRay)
                    {
                        posX = ww.ClientRectangle.Left + leftBoudary + 3;
                    }
                    else
                    {
                        posX = screenPoints00 < leftBoudary ? (leftBoudary + 3) : screenPoints00;
                    }

                    posY = screenPoints01 - (int)gr.MeasureString(text, dataCacheToolfont).Height - 6;
                    break;
                case DrawingBilletPosition.FixedLeft:
                    // Keeps the label's left edge at the anchor's x.
                    posX = screenPoints00;
                    posY = screenPoints01 - (int)gr.MeasureString(text, dataCacheToolfont).Height - 6;
                    break;
            }
        }

        /// <summary>
        ///     Prepares the label text of the billet.
        /// </summary>
        /// <param name="ww">The window.</param>
        /// <param name="param">Inherited from Renderer parameters.</param>
        /// <param name="cacheTool">The horizontal line tool.</param>
        protected virtual string PrepareText(ChartWindow ww, ChartRendererDrawingAdvancedParams param, HorizontalLineDataCacheTool cacheTool)
        {
            // The format comes from lineBasedDataCache.LabelDataFormat.
            return GetFormattedLabel(ww, param, lineBasedDataCache.LabelDataFormat);
        }

        /// <inheritdoc />
        protected override string GetFormattedLabel(ChartWindow ww, ChartRendererDrawingAdvancedParams param, LabelBasedLineDataCacheTool.LineLabelDataFormat format)
        {
            // Only the Value format is handled here; every other format goes to the base
            // implementation.
            if (format == LabelBasedLineDataCacheTool.LineLabelDataFormat.Value)
            {
                string result = string.Empty;
                // Windows other than the main one always format absolute prices; the main window
                // follows the chart's series data type.
                var seriesLabelsDataType = ww.IsMainWindow ? param.EvnorixChart.cashItemSeriesSettings.DataType : ChartCashItemSeriesDataType.Absolute;

                switch (seriesLabelsDataType)
                {
                    case ChartCashItemSeriesDataType.Absolute:
                        // Absolute values are rounded to the instrument's tick size before they
                        // are formatted.
                        double roundedPrice = param.EvnorixChart.Instrument.RoundPriceToTickSize(dataCacheTool.Points[0][1]);
                        result = param.EvnorixChart.Instrument.FormatPrice(roundedPrice);
                        break;
                    case ChartCashItemSeriesDataType.Relative:
                        // Relative values pass through the series' converter and use two decimals
                        // in the current culture's N2 format, so 1.234 gives "1.23%".
                        result = param.EvnorixChart.cashItemSeriesSettings.relativeDataConverter.Calculate(dataCacheTool.Points[0][1]).ToString("N2") + "%";
                        break;
                    case ChartCashItemSeriesDataType.Log:
                        // Log scale gives an empty label, and so does any data type not listed.
                        result = string.Empty;
                        break;
                }

                return result;
            }

            return base.GetFormattedLabel(ww, param, format);
        }

        /// <inheritdoc />
        public override void Draw(Graphics gr, ChartWindow ww, ChartRendererDrawingAdvancedParams param)
        {
            try
            {
                // Selected and hovered both count as highlighted. Any exception skips this line
                // and base.Draw without being reported.
                bool highlight = Selection.CurrentState == SelectionState.Selected || Selection.CurrentState == SelectionState.Hovered;
                DrawHorizontalLine(gr, ww, param, highlight);
                base.Draw(gr, ww, param);
            }
            catch
            {
            }
        }

        /// <summary>
        ///     Draws the billet.
        /// </summary>
        /// <param name="gr">The graphics used.</param>
        /// <param name="text">The text of the billet.</param>
        /// <param name="startPointX">The first point x component.</param>
        /// <param name="startPoinY">The first point y component.</param>
        /// <param name="endPointX">The second point x component.</param>
        /// <param name="endPoinY">The second point y component.</param>
        /// <param name="cacheTool">The horizontal line tool.</param>
        protected virtual void DrawBillet(Graphics gr, string text, float startPointX, float startPoinY, float endPointX, float endPoinY, LabelBasedLineDataCacheTool cacheTool)
        {
            Point posXY = new Point();
            SizeF size = gr.MeasureString(text, cacheTool.Font);

            // The alignment picks a row (top, middle or bottom) and a column (left, center or
            // right) in separate switches. Both switches apply only to Horizontal rotation.
            switch (cacheTool.LabelRotation)
            {
                case LabelBasedLineDataCacheTool.LineLabelRotation.Horizontal:
                    switch (cacheTool.LabelAlignment)
                    {
                        case LabelBasedLineDataCacheTool.LineLabelPosition.TopLeft:
                        case LabelBasedLineDataCacheTool.LineLabelPosition.TopCenter:
                        case LabelBasedLineDataCacheTool.LineLabelPosition.TopRight:
                            // Top row: the text height plus 6 px above endPoinY. Middle row:
                            // centered on the average of the two y values. Bottom row: 3 px below
                            // endPoinY.
                            posXY.Y = (int)(endPoinY - size.Height) - 6;
                            break;
                        case LabelBasedLineDataCacheTool.LineLabelPosition.MiddleLeft:
                        case LabelBasedLineDataCacheTool.LineLabelPosition.MiddleCenter:
                        case LabelBasedLineDataCacheTool.LineLabelPosition.MiddleRight:
                            posXY.Y = (int)((startPoinY + endPoinY) / 2f - size.Height / 2);
                            break;
                        case LabelBasedLineDataCacheTool.LineLabelPosition.BottomLeft:
                        case LabelBasedLineDataCacheTool.LineLabelPosition.BottomCenter:
                        case LabelBasedLineDataCacheTool.LineLabelPosition.BottomRight:
                            posXY.Y = (int)(endPoinY) + 3;
                            break;
                    }

                    switch (cacheTool.LabelAlignment)
                    {
                        // For a span from 0 to 800 and text width 60, the left column gives 2,
                        // center 370 and right 732.
                        case LabelBasedLineDataCacheTool.LineLabelPosition.TopLeft:
                        case LabelBasedLineDataCacheTool.LineLabelPosition.MiddleLeft:
                        case LabelBasedLineDataCacheTool.LineLabelPosition.BottomLeft:
                            posXY.X = (int)(startPointX) + 2;
                            break;
                        case LabelBasedLineDataCacheTool.LineLabelPosition.TopCenter:
                        case LabelBasedLineDataCacheTool.LineLabelPosition.MiddleCenter:
                        case LabelBasedLineDataCacheTool.LineLabelPosition.BottomCenter:
                            posXY.X = (int)((endPointX + startPointX) / 2f - size.Width / 2);
                            break;
                        case LabelBasedLineDataCacheTool.LineLabelPosition.TopRight:
                        case LabelBasedLineDataCacheTool.LineLabelPosition.MiddleRight:
                        case LabelBasedLineDataCacheTool.LineLabelPosition.BottomRight:
                            posXY.X = (int)(endPointX - size.Width) - 8;
                            break;
                    }

                    billetRects[0] = DrawBilletWithText(gr, text, cacheTool.Font, posXY);
                    break;
                case LabelBasedLineDataCacheTool.LineLabelRotation.Vertical:
                    switch (cacheTool.LabelAlignment)
                    {
                        case LabelBasedLineDataCacheTool.LineLabelPosition.TopLeft:
                        case LabelBasedLineDataCacheTool.LineLabelPosition.TopCenter:
                        case LabelBasedLineDataCacheTool.LineLabelPosition.TopRight:
                        case LabelBasedLineDataCacheTool.LineLabelPosition.MiddleLeft:
                        case LabelBasedLineDataCacheTool.LineLabelPosition.MiddleCenter:
                        case LabelBasedLineDataCacheTool.LineLabelPosition.MiddleRight:
                        case LabelBasedLineDataCacheTool.LineLabelPosition.BottomLeft:
                        case LabelBasedLineDataCacheTool.LineLabelPosition.BottomCenter:
                        case LabelBasedLineDataCacheTool.LineLabelPosition.BottomRight:
                            // Vertical rotation computes no offset here; every alignment passes
                            // posXY as created and an angle of 270.
                            billetRects[0] = DrawBilletWithText(gr, text, cacheTool.Font, posXY, 270, posXY);
                            break;
                    }

                    break;
            }
        }
    }
}
