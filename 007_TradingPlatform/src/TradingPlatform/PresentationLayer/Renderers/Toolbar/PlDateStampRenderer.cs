namespace TradingPlatform.PresentationLayer.Renderers.Toolbar
{
    using System.Drawing;
    using Plugins;

    using Utils = TradingPlatform.PresentationLayer.Renderers.Chart.Utils;

    /// <summary>
    /// PlDateStampRenderer class
    /// </summary>
    class PlDateStampRenderer : ToolBarRendererBaseItem
    {
        #region Fields

        /// <summary>
        /// The default width
        /// </summary>
        private const int DefaultWidth = 60;

        /// <summary>
        /// The default height
        /// </summary>
        private const int DefaultHeight = 11;

        /// <summary>
        /// The background brush
        /// </summary>
        protected Brush backgroundBrush;

        /// <summary>
        /// The border pen
        /// </summary>
        protected Pen borderPen;

        /// <summary>
        /// The text brush
        /// </summary>
        protected Brush textBrush;

        /// <summary>
        /// The font
        /// </summary>
        protected Font font;

        /// <summary>
        /// The text
        /// </summary>
        private string text;

        /// <summary>
        /// This is the extra width added to the measured text; for example, a text 40 pixels wide
        /// gives a badge 45 pixels wide.
        /// </summary>
        protected int widthPadding = 5;

        #endregion

        #region Properties

        /// <summary>
        /// Gets or sets the text.
        /// </summary>
        /// <value>
        /// The text.
        /// </value>
        public string Text
        {
            get => this.text;
            set => this.text = value;
        }

        #endregion

        #region Methods

        /// <summary>
        /// Calcs the client rectangle.
        /// </summary>
        /// <param name="x">The x.</param>
        /// <param name="y">The y.</param>
        /// <param name="gr">The gr.</param>
        public override void CalcClientRectangle(int x, int y, Graphics gr)
        {
            // The theme is refreshed on every layout so the font used to measure matches the theme
            // currently selected, at the cost of new brushes, a pen and a font each pass.
            this.OnThemeChanged();

            this.ClientRectangle.X = x;
            // The badge is shifted down 2 pixels and kept 11 pixels high so it sits inside the
            // toolbar row.
            this.ClientRectangle.Y = y + 2;
            // The measured width is truncated to an int before the padding is added.
            this.ClientRectangle.Width = (int) gr.MeasureString(this.Text, this.font).Width + this.widthPadding;
            this.ClientRectangle.Height = DefaultHeight;
        }

        /// <summary>
        /// Draws the specified gr.
        /// </summary>
        /// <param name="gr">The gr.</param>
        public override void Draw(Graphics gr)
        {
            base.Draw(gr);

            if (!this.Visible)
                return;

            // The rounded background and border are drawn first, so the text then lands on top of
            // them.
            난.난낸.낿(gr, this.ClientRectangle, 3, string.Empty, this.backgroundBrush, Color.Empty, this.borderPen,
                false, Utils.StringFormatCenterCenter, null, false, false, 2);

            gr.DrawString(this.Text, this.font,
                this.textBrush,
                this.ClientRectangle,
                Utils.StringFormatCenterCenter);
        }

        /// <summary>
        /// Called when [theme changed].
        /// </summary>
        public override void OnThemeChanged()
        {
            base.OnThemeChanged();

            this.backgroundBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.AccentTextColor);
            this.borderPen = new Pen(Application.Instance.Themes.SelectedTheme.AccentTextColor);

            this.textBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.PrimaryBackColor);

            this.font = new Font(g.qf.냣낳(), 8, FontStyle.Bold, GraphicsUnit.Pixel);
        }

        #endregion
    }

    /// <summary>
    /// PLDateStampWarningRenderer class
    /// </summary>
    class PlDateStampWarningRenderer : PlDateStampRenderer
    {
        #region Methods

        /// <summary>
        /// Called when [theme changed].
        /// </summary>
        public override void OnThemeChanged()
        {
            // The base sets the text and font first; only the fill and border are replaced by the
            // warning colour.
            base.OnThemeChanged();

            this.backgroundBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.WarningColor);
            this.borderPen = new Pen(Application.Instance.Themes.SelectedTheme.WarningColor);
        }

        #endregion
    }

    class PlDateStampDangerRenderer : PlDateStampRenderer
    {
        public PlDateStampDangerRenderer()
        {
            // A narrower padding of 3 makes up part of the room taken by the larger 10-pixel font
            // this class uses.
            widthPadding = 3;
        }

        public override void OnThemeChanged()
        {
            base.OnThemeChanged();

            this.backgroundBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.DangerColor);
            this.borderPen = new Pen(Application.Instance.Themes.SelectedTheme.DangerColor);

            // This repeats the base text brush, so the danger badge keeps the same text colour.
            this.textBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.PrimaryBackColor);

            this.font = new Font(g.qf.냣낳(), 10, FontStyle.Bold, GraphicsUnit.Pixel);
        }
    }
}
