/*
 * Draws one heat-map cell as stacked text: the symbol name, the formatted cell value, then
 * labelled rows whose content depends on the container's data type and source. A Live cell shows
 * change, bid, ask and last. A Historical cell shows volume or change (the figure not used as the
 * source), then the close. Any text wider than its space is drawn with a horizontal gradient brush
 * that fades into the cell background, so it reads as cut off. The two row fonts are assigned only
 * in OnThemeChanged, and DrawPrice measures with them.
 */
namespace MarketHeatMapPanel.Renderers.CellRenderer
{
    using System.Drawing;
    using System.Drawing.Drawing2D;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.PresentationLayer.Plugins;
    using MarketHeatMapPanel.Renderers.Common;
    

    class MarketHeatMapCellStackPanelItem : BaseHeatMapViewItem
    {
        private Color enablePriceFontColor;
        private SolidBrush enablePriceFontBrush;
        private Font priceFont;
        private Font labelFont;
        /// <summary>
        /// Shared gradient profile: the text color holds fully at the left edge, is only 20% of the
        /// way to the background at 70% of the width, then reaches the background at the right
        /// edge.
        /// </summary>
        private readonly Blend blend;

        public Color EnablePriceFontColor
        {
            get => enablePriceFontColor;
            set
            {
                enablePriceFontColor = value;
                // The brush is rebuilt on every set so it always matches the stored color.
                enablePriceFontBrush = new SolidBrush(value);
            }
        }

        public MarketHeatMapCellStackPanelItem(DataContainer container) : base(container)
        {
            blend = new Blend() {
                Factors = new[] { 0, 0.2f, 1 },
                Positions = new[] { 0.0f, 0.7f, 1f }
            };
        }

        public override Color EnableFontColor
        {
            get => base.EnableFontColor;
            set
            {
                base.EnableFontColor = value;
                // Price rows use the enabled font color at alpha 150 of 255, so they look dimmer
                // than the name and value.
                EnablePriceFontColor = Color.FromArgb(150, value);
            }
        }

        public override void OnThemeChanged()
        {
            base.OnThemeChanged();
            priceFont = Resources.Fonts.UbuntuRegular10;
            labelFont = Resources.Fonts.UbuntuBold10;
        }

        public override void DrawContent(Graphics gr)
        {
            var symbol = DataContainer.Symbol;

            // A cell scrolled entirely above the top edge has nothing to show.
            if (ClientRectangle.Y + ClientRectangle.Height <= 0)
                return;

            // Insets 3 px on the left and right and 2 px from the top, and extends 4 px below the
            // cell; for a cell at (10,20,90,90) the area is (13,22,84,94). The clip keeps
            // overflowing text inside it.
            var area = new Rectangle(ClientRectangle.X + 3, ClientRectangle.Y + 2, ClientRectangle.Width - 6, ClientRectangle.Height + 4);

            var y = area.Y;
            gr.SetClip(area);

            var fontBrush = Enabled ? enableFontBrush : disableFontBrush;
            var priceBrush = Enabled ? enablePriceFontBrush : disableFontBrush;

            var symbolSize = gr.MeasureString(symbol.Name, SecondaryFont);
            // The cast assumes the font brushes are SolidBrush instances, because the gradient
            // needs their color.
            var brush = symbolSize.Width > area.Width ? GetGradientBrush(area.Left, area.Right, ((SolidBrush)fontBrush).Color, Background) : fontBrush;
            gr.DrawString(symbol.Name, SecondaryFont, brush, area.X, y);
            // Each row advances y by its measured height, and the following rows start below it.
            y += (int)symbolSize.Height + 1;

            var formatedValue = GetFormattedValue();
            var nameSize = gr.MeasureString(formatedValue, PrimaryFont);
            brush = nameSize.Width > area.Width ? GetGradientBrush(area.Left, area.Right, ((SolidBrush)fontBrush).Color, Background) : fontBrush;
            gr.DrawString(formatedValue, PrimaryFont, brush, area.X, y);
            y += (int)nameSize.Height - 1;

            if (DataContainer.DataType == MarketHeatMapDataType.Live)
            {
                y += DrawPrice(gr, priceBrush, "Ch:", symbol.FormatPrice(symbol.Change), area, y);
                y += DrawPrice(gr, priceBrush, "B:", symbol.FormatPrice(symbol.Bid), area, y);
                y += DrawPrice(gr, priceBrush, "A:", symbol.FormatPrice(symbol.Ask), area, y);
                y += DrawPrice(gr, priceBrush, "L:", symbol.FormatPrice(symbol.Last), area, y);
            }
            else if (DataContainer.DataType == MarketHeatMapDataType.Historical)
            {
                // With Change as the source the extra row shows volume, and with Volume as the
                // source it shows change.
                if (DataContainer.Source == MarketHeatMapSource.Change)
                {
                    y += DrawPrice(gr, priceBrush, "V:", symbol.FormatQuantity(DataContainer.Volume, Application.Instance.NeedDisplayQuantityInLots(symbol.SymbolType), UseAbbriviateVolume), area, y);
                }
                else if (DataContainer.Source == MarketHeatMapSource.Volume)
                {
                    y += DrawPrice(gr, priceBrush, "Ch:", symbol.FormatPrice(DataContainer.Change), area, y);
                }

                y += DrawPrice(gr, priceBrush, "C:", symbol.FormatPrice(DataContainer.HistoryClosePrice), area, y);
            }
            gr.ResetClip();
        }

        /// <summary>
        /// Draws "label value" on one row and returns the row height (the taller of the two
        /// measurements) for the caller to add to y. The value gets a fade only when it is wider
        /// than the space left after the label, and the fade starts from the brush color at alpha
        /// 230.
        /// </summary>
        private int DrawPrice(Graphics gr, Brush brush, string label, string value, Rectangle area, int y)
        {
            label += " ";
            var labelSize = gr.MeasureString(label, priceFont);
            var valueSize = gr.MeasureString(value, labelFont);
            var valueBrush = valueSize.Width > area.Width - labelSize.Width ? GetGradientBrush(area.Left, area.Right, Color.FromArgb(230, ((SolidBrush)brush).Color), Background) : brush;
            gr.DrawString(label, labelFont, brush, area.X, y);
            gr.DrawString(value, priceFont, valueBrush, area.X + labelSize.Width, y);
            return (int)System.Math.Max(labelSize.Height, valueSize.Height);
        }

        private LinearGradientBrush GetGradientBrush(int leftX, int rightX, Color fromColor, Color toColor)
        {
            // Both points share a y value, so the gradient runs only along x and the value 10 does
            // not affect the colors.
            var p1 = new Point(leftX - 1, 10);
            var p2 = new Point(rightX, 10);
            return new LinearGradientBrush(p1, p2, fromColor, toColor) { Blend = blend};
        }
    }
}
