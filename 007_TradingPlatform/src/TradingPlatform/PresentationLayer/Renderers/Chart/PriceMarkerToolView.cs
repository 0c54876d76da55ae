/*
 * Draws a price marker: a small dot at the anchor point and, above it, a filled rounded label
 * showing the formatted price with a triangular pointer down to the dot. Each Draw keeps the
 * tool's Price and the anchor's screen position in step. If Price was changed from outside, the
 * anchor is moved to that price. Otherwise, Price is re-read from the anchor's screen Y,
 * reformatted and parsed back. The label and dot rectangles computed while drawing are reused for
 * hit testing.
 */
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Linq;
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>
    /// Implements drawing of a price marker
    /// </summary>
    public class PriceMarkerToolView : ToolView
    {
        /// <summary>
        /// Fraction of the measured text size added as padding, so text 50x10 gives a 60x12 label.
        /// </summary>
        const double TextRectangleIndentFactor = 0.2;
		const double TextAndArrowRectanglesIndentFactor = 0.2;
        /// <summary>
        /// Vertical gap in pixels between the label's bottom edge and the anchor point, leaving
        /// room for the pointer.
        /// </summary>
        const int arrowHeight = 9;
        /// <summary>
        /// Used as the pointer's base width: half of it goes on each side of the anchor X.
        /// </summary>
        const int radius = 7;
        /// <summary>
        /// Serves both as the anchor dot's radius and as the label's corner radius.
        /// </summary>
        const int PricePointRadius = 2;

        /// <summary>
        /// Recomputed on every DrawPriceMarker call and read by IsSelectCheck.
        /// </summary>
        private Rectangle priceMarkerRectangle;
        private readonly PriceMarkerDataCacheTool priceMarkerDataCacheTool;
        private bool initialized;
        /// <summary>
        /// Last price synchronised with the screen point. A mismatch with the tool's Price means
        /// the price was set from outside.
        /// </summary>
        private double formattedPrice;
        private Rectangle pricePointRectangle;

        public override string Title => Loc.PriceMarker;

        public PriceMarkerToolView(DataCacheTool dataCacheTool) : base(dataCacheTool)
        {
            priceMarkerDataCacheTool = dataCacheTool as PriceMarkerDataCacheTool;
        }

        public override bool IsSelectCheck(int x, int y, Rectangle screenRect)
        {
            // Both rectangles come from the previous Draw, so the marker cannot be hit before it
            // has been drawn once.
            return priceMarkerRectangle.Contains(x, y) || pricePointRectangle.Contains(x, y);
        }

        public override void Draw(Graphics gr, ChartWindow ww, ChartRendererDrawingAdvancedParams param)
        {
            base.Draw(gr, ww, param);
            // Nothing is drawn until the single anchor point has been placed.
            if (dataCacheTool.PointsInitialized != 1) return;
            if (!initialized) Initialize(ww, param);
            if (priceMarkerDataCacheTool.Price != formattedPrice)
            {
                // The screen X is kept, and only Y is moved to the new price's screen coordinate.
                MoveScreenPoints(ww, 0, screenPoints[0][0], ww.PointsConverter.GetScreenY(priceMarkerDataCacheTool.Price), null, true, true);
                priceMarkerDataCacheTool.FormatedPrice = param.Symbol.FormatPrice(priceMarkerDataCacheTool.Price);
                formattedPrice = priceMarkerDataCacheTool.Price;
            }
            else UpdateScreenPoints(ww, param);

            DrawReferenceLine(gr);
            DrawPriceMarker(gr);
        }

        private void DrawPriceMarker(Graphics gr)
        {
            SizeF textSize = gr.MeasureString(priceMarkerDataCacheTool.FormatedPrice, dataCacheTool.Font);
            var rectWidth = textSize.Width + textSize.Width * TextRectangleIndentFactor;
            var rectHeight = textSize.Height + textSize.Height * TextRectangleIndentFactor;
            // The label is centred horizontally on the anchor, with its bottom arrowHeight above
            // it. For anchor (100,200) and label 60x12, the label is at (70,179).
            var rectCoords = new Point(screenPoints[0][0] - (int)rectWidth / 2, screenPoints[0][1] - (int)rectHeight - arrowHeight);
            priceMarkerRectangle = new Rectangle(rectCoords.X, rectCoords.Y, (int)rectWidth, (int)rectHeight);

            gr.FillPath(priceMarkerDataCacheTool.FillBrush, GetArrowPath());
            gr.FillPath(priceMarkerDataCacheTool.FillBrush, RoundedRect(priceMarkerRectangle, PricePointRadius));
            gr.DrawString(priceMarkerDataCacheTool.FormatedPrice, dataCacheTool.Font, dataCacheTool.Pen.Brush, priceMarkerRectangle, new StringFormat() { Alignment = StringAlignment.Center, LineAlignment = StringAlignment.Center });
		}

        private GraphicsPath GetArrowPath()
        {
            // The triangle's base sits one pixel inside the label's bottom edge so the two fills
            // join, and its tip is 4 pixels below the label.
            var p1 = new PointF(screenPoints[0][0] - radius / 2f, priceMarkerRectangle.Bottom - 1);
		    var p2 = new PointF(screenPoints[0][0] + radius / 2f, priceMarkerRectangle.Bottom - 1);
		    var p3 = new PointF(screenPoints[0][0], priceMarkerRectangle.Bottom + 4);

			var path = new GraphicsPath();
			path.AddLine(p1, p2);
			path.AddLine(p2, p3);
			path.AddLine(p3, p1);
	        path.CloseFigure();
            return path;
        }

		private void UpdateScreenPoints(ChartWindow ww, ChartRendererDrawingAdvancedParams param)
        {
            // update price
            var newPrice = AdjustTickSizeAccordingly(ww.PointsConverter.GetDataY(screenPoints[0][1]), param.MainPriceRenderer);
            // Formatting and then parsing back stores the price rounded as it is displayed. If the
            // string does not parse, TryParse writes 0 into Price.
            priceMarkerDataCacheTool.FormatedPrice = param.Symbol.FormatPrice(newPrice);
            double.TryParse(priceMarkerDataCacheTool.FormatedPrice, out priceMarkerDataCacheTool.Price);
            // Records the synced value so the next Draw takes the screen-driven branch, not the
            // move branch.
            formattedPrice = priceMarkerDataCacheTool.Price;
        }

        private void DrawReferenceLine(Graphics gr)
        {
            // Builds a 4x4 square centred on the anchor, which is both the dot and its hit area.
            pricePointRectangle = new Rectangle { X = screenPoints[0][0] - PricePointRadius, Y = screenPoints[0][1] - PricePointRadius, Width = 2 * PricePointRadius, Height = 2 * PricePointRadius };
            gr.FillEllipse(priceMarkerDataCacheTool.PricePointBrush, pricePointRectangle);
        }

        private void Initialize(ChartWindow ww, ChartRendererDrawingAdvancedParams param)
        {
            // Tick size and visible digits are taken once, at the price the tool has on its first
            // Draw.
            priceMarkerDataCacheTool.TickSize = param.Symbol.GetTickSize(priceMarkerDataCacheTool.Price);
            priceMarkerDataCacheTool.VisibleDigits = CountVisibleDigitsInPriceTickSize(param.Symbol.FormatPrice(priceMarkerDataCacheTool.TickSize));
            UpdateScreenPoints(ww, param);
            initialized = true;
        }

        private double AdjustTickSizeAccordingly(double price, ChartMainPriceRenderer mainPriceRenderer)
        {
            var adjustedPrice = price;
            // Converts a value read from a relative or log scale back into a plain price, and
            // passes absolute values through unchanged.
            switch (mainPriceRenderer.cashSettings.DataType)
            {
                case ChartCashItemSeriesDataType.Relative:
                    adjustedPrice = mainPriceRenderer.cashSettings.relativeDataConverter.Revert(price);
                    break;
                case ChartCashItemSeriesDataType.Log:
                    adjustedPrice = mainPriceRenderer.cashSettings.logDataConverter.Revert(price);
                    break;
                case ChartCashItemSeriesDataType.Absolute:
                default:
                    adjustedPrice = price;
                    break;
            }
            return adjustedPrice;
        }

        private int CountVisibleDigitsInPriceTickSize(string price)
        {
            var counter = 0;
            // Counts the digits at the end of the formatted tick size, stopping at the first
            // non-digit. For example, "0.25" gives 2.
            foreach (var c in price.Reverse())
            {
                var parsed = int.TryParse(c.ToString(), out _);
                if (!parsed) break;
                counter++;
            }

            return counter;
        }

        /// <summary>
        /// Builds a closed rounded rectangle by moving one diameter-sized arc box to each corner in
        /// turn: top-left, top-right, bottom-right, bottom-left. A radius of 0 gives a plain
        /// rectangle.
        /// </summary>
        public static GraphicsPath RoundedRect(Rectangle bounds, int radius)
        {
            int diameter = radius * 2;
            Size size = new Size(diameter, diameter);
            Rectangle arc = new Rectangle(bounds.Location, size);
            GraphicsPath path = new GraphicsPath();

            if (radius == 0)
            {
                path.AddRectangle(bounds);
                return path;
            }

            // top left arc  
            path.AddArc(arc, 180, 90);

            // top right arc  
            arc.X = bounds.Right - diameter;
            path.AddArc(arc, 270, 90);

            // bottom right arc  
            arc.Y = bounds.Bottom - diameter;
            path.AddArc(arc, 0, 90);

            // bottom left arc 
            arc.X = bounds.Left;
            path.AddArc(arc, 90, 90);

            path.CloseFigure();
            return path;
        }
	}
}
