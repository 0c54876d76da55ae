/*
 * Draws a small hint next to the cursor showing the active order type's abbreviation and the order
 * quantity. TickAsync refreshes the cached order parameters, and Draw only reads that cached
 * object, so drawing never builds parameters itself. Draw relies on OnThemeChanged having created
 * the font and brushes first. Nothing is drawn while the mouse is off a price, no order type is
 * set, or no parameters or symbol are available.
 */
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.DOMLadder.Interfaces;
using TradingPlatform.PresentationLayer.Renderers.LadderView;
using TradingPlatform.PresentationLayer.Renderers.Scalper;

namespace 냣
{
    class OrderHintRenderer: ScalperRendererBase
    {
        private readonly 너.ICursorLocationProvider cursorProvider;
        private readonly 너.IMousePriceProvider priceProvider;
        private readonly IGetOrderParameters orderParameters;
        private readonly 너.IShowSpread orderTypeProvider;
        private PlaceOrderRequestParameters placeOrderParameters;
        private Font hintFont;
        private SolidBrush hintTextBrush;
        private SolidBrush hintBackBrush;
        private readonly StringFormat hintFormat;

        public OrderHintRenderer(너.ICursorLocationProvider cursorProvider, 너.IMousePriceProvider priceProvider, IGetOrderParameters orderParameters, 너.IShowSpread orderTypeProvider) {
            this.cursorProvider = cursorProvider;
            this.priceProvider = priceProvider;
            this.orderParameters = orderParameters;
            this.orderTypeProvider = orderTypeProvider;
            hintFormat = new StringFormat {
                Alignment = StringAlignment.Near,
                LineAlignment = StringAlignment.Center,
                Trimming = StringTrimming.EllipsisCharacter,
                FormatFlags = StringFormatFlags.NoWrap
            };
        }

        public override void Draw(Graphics gr) {
            base.Draw(gr);
            double num = priceProvider.MouseOnPrice;
            TradingPlatform.BusinessLayer.OrderType orderType = orderTypeProvider.OrderType;
            // The field is read once into a local, so the checks and the text use the same object
            // even if TickAsync replaces it.
            PlaceOrderRequestParameters parameters = placeOrderParameters;
            if (!double.IsNaN(num) && orderType != null && parameters != null && parameters.Symbol != null) {
                string text = orderType.Abbreviation + g.qf.냣낮() + parameters.Symbol.FormatQuantity(parameters.Quantity, Application.Instance.NeedDisplayQuantityInLots(parameters.Symbol.SymbolType), TradingPlatform.PresentationLayer.Renderers.Scalper.ScalperRendererBase.AbbreviateVolumes);
                Point curCursorLocation = cursorProvider.CurCursorLocation;
                // The hint sits 10 px right of and 18 px below the cursor, 15 px tall, and 4 px
                // wider than the text. Example: cursor X 290 and text 60 px give 300–364; with a
                // right edge of 350 it shifts left by 14 to X 286. Only the right edge is clamped.
                Rectangle hintRect = new Rectangle(curCursorLocation.X + 10, curCursorLocation.Y + 18, (int)gr.MeasureString(text, hintFont).Width + 4, 15);
                if (hintRect.Right > Rectangle.Right) {
                    hintRect.X = hintRect.X - (hintRect.Right - Rectangle.Right);
                }
                gr.FillRectangle(hintBackBrush, hintRect);
                gr.DrawString(text, hintFont, hintTextBrush, hintRect, hintFormat);
            }
        }

        public override void OnThemeChanged() {
            base.OnThemeChanged();
            // New font and brush objects are created on every theme change.
            hintFont = new Font(g.qf.낒넏(), 10f, GraphicsUnit.Pixel);
            hintTextBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.ActiveTextColor);
            hintBackBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.SecondaryBackColor);
        }

        /// <summary>
        /// The parameters are cleared whenever there is no price under the mouse or no order type,
        /// so the next Draw shows nothing.
        /// </summary>
        public override void TickAsync() {
            base.TickAsync();
            if (double.IsNaN(priceProvider.MouseOnPrice)) {
                placeOrderParameters = null;
                return;
            }
            TradingPlatform.BusinessLayer.OrderType orderType = orderTypeProvider.OrderType;
            if (orderType == null) {
                placeOrderParameters = null;
                return;
            }
            placeOrderParameters = orderParameters.CurrentPlaceOrderParameters(orderType);
        }
    }
}
