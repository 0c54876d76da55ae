/*
 * Draws one tree-map cell: the base item paints the background and hover border, then DrawContent
 * centres the symbol name above its formatted change or volume value. GetFont picks a font pair
 * from the cell size, larger for roomy cells and smaller for cramped ones, falling back to the
 * theme pair set in OnThemeChanged. If the chosen fonts still do not fit, both strings are blanked
 * so only the colored cell shows.
 */
namespace MarketHeatMapPanel.Renderers.TreeMarRenderer
{
    using System;
    using System.Drawing;

    using MarketHeatMapPanel.Renderers.Common;

    using TradingPlatform.PresentationLayer.Plugins;
    using static TradingPlatform.PresentationLayer.Plugins.Resources;

    /// <summary>
    /// Tree map renderer item.
    /// </summary>
    internal class TreeMapRendererItem : BaseHeatMapViewItem
    {
        /// <summary>
        /// Center Center String format.
        /// </summary>
        private readonly StringFormat centerCenterSF;

        /// <summary>
        /// The middle point.
        /// </summary>
        private Point middle;

        /// <summary>
        /// Initializes a new instance of the <see cref="TreeMapRendererItem"/> class.
        /// </summary>
        /// <param name="container">Item data container.</param>
        public TreeMapRendererItem(DataContainer container)
            : base(container)
        {
            // Both alignments are centred, so the x and y passed to DrawString below mark the
            // centre of each text, not its top-left corner.
            this.centerCenterSF = new StringFormat() { LineAlignment = StringAlignment.Center, Alignment = StringAlignment.Center };
        }

        #region public methods

        /// <summary>
        /// Draw on canvas data from this item.
        /// </summary>
        /// <param name="gr">Graphic Object for draw.</param>
        public override void DrawContent(Graphics gr)
        {
            base.DrawContent(gr);

            // The clip keeps text inside the cell, and the ResetClip at the end must run or later
            // drawing on the same Graphics would stay clipped to this cell.
            gr.SetClip(this.ClientRectangle);

            // Symbol is read without a null check because Draw reaches DrawContent only when
            // CheckVisibility has left the item visible, which needs a non-null Symbol.
            string symbolName = this.DataContainer.Symbol.Name;
            string valueText = this.GetFormattedValue();

            (Font symbolFont, Font valueFont) = this.GetFont(gr, symbolName, valueText, this.ClientRectangle.Width, this.ClientRectangle.Height);

            var symbolSize = gr.MeasureString(symbolName, symbolFont);
            var valueSize = gr.MeasureString(valueText, valueFont);

            // The check uses the wider and taller of the two strings, so if either one would
            // overflow, neither is drawn.
            if (this.ClientRectangle.Width < Math.Max(symbolSize.Width, valueSize.Width) ||
                this.ClientRectangle.Height < Math.Max(symbolSize.Height, valueSize.Height))
            {
                symbolName = valueText = string.Empty;
            }

            // The symbol is drawn half its height above this point and the value half its height
            // below, which stacks the two lines around the cell centre.
            this.middle.X = this.ClientRectangle.X + (this.ClientRectangle.Width / 2);
            this.middle.Y = this.ClientRectangle.Y + (this.ClientRectangle.Height / 2);

            // draw symbol name.
            gr.DrawString(symbolName, symbolFont, this.enableFontBrush, this.middle.X, this.middle.Y - (symbolSize.Height / 2), this.centerCenterSF);

            // draw value data.
            gr.DrawString(valueText, valueFont, this.enableFontBrush, this.middle.X, this.middle.Y + (valueSize.Height / 2), this.centerCenterSF);

            gr.ResetClip();
        }

        /// <summary>
        /// Reset all rendering resource when theme was changed.
        /// </summary>
        public override void OnThemeChanged()
        {
            base.OnThemeChanged();
            // This is the default pair that GetFont returns when neither its enlarged check nor
            // its reduced check passes.
            this.PrimaryFont = Resources.Fonts.UbuntuMedium10;
            this.SecondaryFont = Resources.Fonts.UbuntuMedium12;
        }
        #endregion

        #region private methods

        /// <summary>
        /// Worked example: symbol 40x14 and value 50x16 fit a 120x30 cell. Padded, they become
        /// 50.9x16.5 and 107.5x23.5, which still fit, so the 12/18 pair is returned.
        /// </summary>
        private (Font symbolFont, Font valueFont) GetFont(Graphics gr, string symbolName, string valueText, int width, int height)
        {
            var symPrefSize = gr.MeasureString(symbolName, this.PrimaryFont);
            var valPrefSize = gr.MeasureString(valueText, this.SecondaryFont);

            if (width > Math.Max(symPrefSize.Width, valPrefSize.Width) && height > Math.Max(symPrefSize.Height, valPrefSize.Height))
            {
                var symboSize = symPrefSize;
                symboSize.Height += 2.5f;
                symboSize.Width += 10.9f;

                var valueSize = valPrefSize;
                valueSize.Height += 7.5f;
                valueSize.Width += 57.5f;

                if (width > Math.Max(symboSize.Width, valueSize.Width) && height > Math.Max(symboSize.Height, valueSize.Height))
                {
                    return (Resources.Fonts.UbuntuMedium12, Resources.Fonts.UbuntuMedium18);
                }

            }
            else
            {
                var symboSize = symPrefSize;
                symboSize.Height -= 0.85f;
                symboSize.Width -= 3.7f;

                var valueSize = valPrefSize;
                valueSize.Height -= 2.5f;
                valueSize.Width -= 19.2f;

                if (width > Math.Max(symboSize.Width, valueSize.Width) && height > Math.Max(symboSize.Height, valueSize.Height))
                {
                    return (Resources.Fonts.UbuntuMedium7, Resources.Fonts.UbuntuMedium10);
                }
            }

            // This is reached when a roomy cell cannot take the large pair, or a cramped cell
            // cannot take even the small pair. In the cramped case, DrawContent's size check then
            // usually blanks the text.
            return (this.PrimaryFont, this.SecondaryFont);
        }
        #endregion
    }
}
