namespace MarketHeatMapPanel.Renderers.Common
{
    using System;
    using System.Drawing;

    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Utils;
    using TradingPlatform.PresentationLayer.Plugins;
    using static TradingPlatform.PresentationLayer.Plugins.Resources;
    using TradingPlatform.PresentationLayer.Renderers.Toolbar;

    /// <summary>
    /// Base heat map view item.
    /// </summary>
    internal class BaseHeatMapViewItem : ToolBarRendererBaseItem
    {
        #region private fields

        /// <summary>
        /// Enable Background color.
        /// </summary>
        private Color background;

        /// <summary>
        /// Enable Background brush.
        /// </summary>
        protected Brush enableBGBrush;

        /// <summary>
        /// Disable Background brush.
        /// </summary>
        protected Brush disableBGBrush;

        /// <summary>
        /// Enable Font color.
        /// </summary>
        private Color enableFontColor;

        /// <summary>
        /// Enable Font brush.
        /// </summary>
        protected Brush enableFontBrush;

        /// <summary>
        /// Disable Font color.
        /// </summary>
        private Color disableFontColor;

        /// <summary>
        /// Disable Font brush.
        /// </summary>
        protected Brush disableFontBrush;

        /// <summary>
        /// Hover Color.
        /// </summary>
        private Color hoverColor;

        /// <summary>
        /// Hover Pen.
        /// </summary>
        protected Pen hoverPen;
        #endregion

        #region constructor

        /// <summary>
        /// Initializes a new instance of the <see cref="BaseHeatMapViewItem"/> class.
        /// </summary>
        /// <param name="container">Renderer data container.</param>
        public BaseHeatMapViewItem(DataContainer container)
        {
            this.DataContainer = container;
        }
        #endregion

        #region properties

        /// <summary>
        /// Gets or sets data.
        /// </summary>
        public DataContainer DataContainer { get; set; }

        /// <summary>
        /// Gets or sets a value indicating whether is selected.
        /// </summary>
        public bool IsSelected { get; set; }

        /// <summary>
        /// Gets or sets enabled background color.
        /// </summary>
        public Color Background
        {
            get
            {
                return this.background;
            }

            set
            {
                // Brushes are recreated only when the color actually changes, so repeated theme
                // resets with the same color keep the existing brushes.
                if (!this.background.Equals(value))
                {
                    this.background = value;
                    this.enableBGBrush = new SolidBrush(value);
                    // The disabled background is the same color at alpha 100 of 255, drawn when
                    // the symbol is not in the Fine state.
                    this.disableBGBrush = new SolidBrush(Color.FromArgb(100, value));
                }
            }
        }

        /// <summary>
        /// Gets or sets primary font type.
        /// </summary>
        public Font PrimaryFont { get; set; }

        /// <summary>
        /// Gets or sets secondary font type.
        /// </summary>
        public Font SecondaryFont { get; set; }

        /// <summary>
        /// Gets or sets enabled font color.
        /// </summary>
        public virtual Color EnableFontColor
        {
            get
            {
                return this.enableFontColor;
            }

            set
            {
                this.enableFontColor = value;
                // A new brush is created on every set, even when the color is unchanged.
                this.enableFontBrush = new SolidBrush(value);
            }
        }

        /// <summary>
        /// Gets or sets disabled font color.
        /// </summary>
        public Color DisableFontColor
        {
            get
            {
                return this.disableFontColor;
            }

            set
            {
                this.disableFontColor = value;
                this.disableFontBrush = new SolidBrush(value);
            }
        }

        /// <summary>
        /// Gets or sets hover color.
        /// </summary>
        public Color HoverColor
        {
            get
            {
                return this.hoverColor;
            }

            set
            {
                this.hoverColor = value;
                this.hoverPen = new Pen(value);
            }
        }

        /// <summary>
        /// Gets or sets a value indicating whether cell is visible.
        /// </summary>
        public bool IsUserVisible { get; internal set; }

        /// <summary>
        /// Gets or sets a value indicating whether change or volume values should be short or not.
        /// </summary>
        public static bool UseAbbriviateVolume { get; set; }
        #endregion

        #region public methods

        /// <summary>
        /// Gets value from container data.
        /// </summary>
        /// <returns>Value.</returns>
        public double GetValue()
        {
            // A NaN value, or a source other than Change or Volume, yields 0, so coloring and text
            // never see NaN.
            switch (this.DataContainer.Source)
            {
                case MarketHeatMapSource.Change:
                    if (!double.IsNaN(this.DataContainer.ChangePercentage))
                    {
                        return this.DataContainer.ChangePercentage;
                    }

                    break;
                case MarketHeatMapSource.Volume:
                    if (!double.IsNaN(this.DataContainer.Volume))
                    {
                        return this.DataContainer.Volume;
                    }

                    break;
            }

            return 0;
        }

        /// <summary>
        /// Gets formatted value.
        /// </summary>
        /// <returns>Formatted text.</returns>
        public string GetFormattedValue()
        {
            double value = this.GetValue();
            string text = string.Empty;

            // Zero returns "0" without a sign or percent, whatever the source.
            if (value == 0)
            {
                return "0";
            }

            switch (this.DataContainer.Source)
            {
                case MarketHeatMapSource.Change:

                    if (value > 0)
                    {
                        // Only positive changes get an explicit "+"; negative values carry their
                        // own minus sign from formatting.
                        text = "+";
                    }

                    text += value.Format(2, false) + "%";
                    break;
                case MarketHeatMapSource.Volume:

                    text = this.DataContainer.Symbol.FormatQuantity(value, Application.Instance.NeedDisplayQuantityInLots(this.DataContainer.Symbol.SymbolType), UseAbbriviateVolume);
                    break;
            }

            return text;
        }

        /// <summary>
        /// Draw on canvas data from this item.
        /// </summary>
        /// <param name="gr">Graphic Object for draw.</param>
        public override void Draw(Graphics gr)
        {
            // Visibility and enabled state are recomputed from the symbol on every draw, so a cell
            // hides while it has no symbol and dims while the symbol is not Fine.
            this.CheckVisibility();

            if (!this.Visible)
            {
                return;
            }

            this.DrawBackground(gr);

            if ((this.State == ToolBarRendererBaseItemState.Hover) || this.IsSelected)
            {
                // The outline is drawn one pixel outside the cell on every side so it frames the
                // fill rather than covering it.
                gr.DrawRectangle(this.hoverPen, this.ClientRectangle.X - 1, this.ClientRectangle.Y - 1, this.ClientRectangle.Width + 1, this.ClientRectangle.Height + 1);
            }

            this.DrawContent(gr);
        }

        /// <summary>
        /// Calculate client rectangle.
        /// </summary>
        /// <param name="x">X item pos.</param>
        /// <param name="y">Y item pos.</param>
        /// <param name="cellWidth">Item width size.</param>
        /// <param name="cellHeight">Item height size.</param>
        /// <param name="gr">Graphic Object for measure string.</param>
        public virtual void CalcClientRectangle(int x, int y, int cellWidth, int cellHeight, Graphics gr)
        {
            // The base sets only the position; width and height come from the layout passed in
            // here.
            this.CalcClientRectangle(x, y, gr);
            this.ClientRectangle.Width = cellWidth;
            this.ClientRectangle.Height = cellHeight;
        }

        /// <summary>
        /// Reset all rendering resource when theme was changed.
        /// </summary>
        public override void OnThemeChanged()
        {
            base.OnThemeChanged();
            this.PrimaryFont = Resources.Fonts.UbuntuBold17;
            this.SecondaryFont = Resources.Fonts.UbuntuMedium10;
            this.EnableFontColor = Color.White;
            this.DisableFontColor = Color.FromArgb(76, Color.Gray);
            this.HoverColor = Application.Instance.Themes.SelectedTheme.AccentHoverColor;
            // The orange background is a default; renderers are expected to set Background from
            // the value colors.
            this.Background = Color.Orange;
        }
        #endregion

        #region protected methods

        /// <summary>
        /// Draw on canvas data from this item.
        /// </summary>
        /// <param name="gr">Graphic Object for draw.</param>
        public virtual void DrawContent(Graphics gr)
        {
        }

        /// <summary>
        /// Draw on canvas background.
        /// </summary>
        /// <param name="gr">Graphic Object for draw.</param>
        public virtual void DrawBackground(Graphics gr)
        {
            if (this.Enabled)
            {
                gr.FillRectangle(this.enableBGBrush, this.ClientRectangle);
            }
            else
            {
                gr.FillRectangle(this.disableBGBrush, this.ClientRectangle);
            }
        }

        /// <summary>
        /// Calculate client rectangle.
        /// </summary>
        /// <param name="x">X item pos.</param>
        /// <param name="y">Y item pos.</param>
        /// <param name="gr">Graphic Object for set position graphic for draw.</param>
        public override void CalcClientRectangle(int x, int y, Graphics gr)
        {
            this.ClientRectangle.X = x;
            this.ClientRectangle.Y = y;
        }
        #endregion

        #region private methods

        private void CheckVisibility()
        {
            // A null symbol always ends with the item both invisible and disabled.
            if (this.Visible && (this.DataContainer.Symbol == null))
            {
                this.Visible = false;
            }
            else if (!this.Visible && (this.DataContainer.Symbol != null))
            {
                this.Visible = true;
            }

            if (this.Enabled)
            {
                // When this branch disables the item it returns at once, so the re-enable check
                // below cannot undo it in the same call.
                if ((this.DataContainer.Symbol == null) || (this.DataContainer.Symbol.State != BusinessObjectState.Fine))
                {
                    this.Enabled = false;
                    return;
                }
            }

            if (!this.Enabled && (this.DataContainer.Symbol != null))
            {
                if (this.DataContainer.Symbol.State == BusinessObjectState.Fine)
                {
                    this.Enabled = true;
                }

                return;
            }
        }
        #endregion
    }
}
