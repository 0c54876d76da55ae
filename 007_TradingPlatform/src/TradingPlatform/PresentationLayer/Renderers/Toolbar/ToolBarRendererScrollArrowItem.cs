namespace TradingPlatform.PresentationLayer.Renderers.Toolbar
{
    using System;
    using System.Drawing;
    using BusinessLayer;
    using Chart;
    using Plugins;
    using Plugins.NAML;
    using Plugins.ViewControllers;
    using Plugins.ViewControllers.Lookup;

    /// <summary>
    /// Toolbar scroll arrow item
    /// </summary>
    public class ToolBarRendererScrollArrowItem : ToolBarRendererBaseItem, IDisposable
    {
        /// <summary>
        /// The fill behind the glyph is taken from this resource, which BackGroundColor sets to a
        /// partly transparent background colour.
        /// </summary>
        private readonly ColorResource unchangedBrushFont;
        private readonly ColorResource unChangedBrushBackGround;
        private readonly ColorResource highLightBrush;

        private static readonly StringFormat SF = new StringFormat
        {
            LineAlignment = StringAlignment.Center,
            Alignment = StringAlignment.Center,
        };
        
        private string arrowGlyph;
        private Color backGroundColor;
        private Font font;

        /// <summary>
        /// Gets or sets the arrow glyph
        /// </summary>
        /// <value>
        /// The arrow glyph
        /// </value>
        public string ArrowGlyph 
        { 
            get => this.arrowGlyph; 
            set => this.arrowGlyph = value; 
        }

        /// <summary>
        /// Gets or sets the back ground color
        /// </summary>
        /// <value>
        /// The back ground color
        /// </value>
        public Color BackGroundColor
        {
            get => this.backGroundColor;
            set
            {
                this.backGroundColor = value;
                // Alpha 200 of 255 keeps the arrow's fill slightly see-through over whatever lies
                // beneath it.
                this.unchangedBrushFont.Color = Color.FromArgb(200, value);
            }
        }

        /// <summary>
        /// Gets the font
        /// </summary>
        /// <value>
        /// The font
        /// </value>
        public Font Font 
        { 
            get => this.font; 
            private set => this.font = value;
        }
        
        /// <summary>
        /// Initializes a new instance of the <see cref="ToolBarRendererScrollArrowItem"/> class.
        /// </summary>
        public ToolBarRendererScrollArrowItem()
        {
            // The size is fixed at 20 by 20; CalcClientRectangle only moves the item and never
            // resizes it.
            this.ClientRectangle.Width = 20;
            this.ClientRectangle.Height = 20;
            this.ArrowGlyph = g.qf.냣낛();
            this.unchangedBrushFont = new ColorResource();
            this.unChangedBrushBackGround = new ColorResource();
            this.highLightBrush = new ColorResource();
        }

        /// <summary>
        /// Calcs the client rectangle.
        /// </summary>
        /// <param name="x">The x.</param>
        /// <param name="y">The y.</param>
        /// <param name="gr">The gr.</param>
        public override void CalcClientRectangle(int x, int y, Graphics gr)
        {
            this.ClientRectangle.X = x;
            this.ClientRectangle.Y = y;
        }

        /// <summary>
        /// Draws the specified gr.
        /// </summary>
        /// <param name="gr">The gr.</param>
        public override void Draw(Graphics gr)
        {
            // The background is filled on every draw, so the glyph is never painted over a stale
            // frame.
            gr.FillRectangle(this.unchangedBrushFont.Brush, this.ClientRectangle);

            // Any state other than None, such as hover or press, draws the glyph in the accent
            // colour.
            if (this.State != ToolBarRendererBaseItemState.None)
                gr.DrawString(this.ArrowGlyph, this.Font, this.highLightBrush.Brush, this.ClientRectangle, SF);
            else
                gr.DrawString(this.ArrowGlyph, this.Font, this.unChangedBrushBackGround.Brush, this.ClientRectangle, SF);
        }

        /// <summary>
        /// Called when [theme changed].
        /// </summary>
        public override void OnThemeChanged()
        {
            base.OnThemeChanged();

            // Font and all colours are set here, so Draw depends on OnThemeChanged having run at
            // least once before it.
            this.Font = Plugins.Resources.Fonts.IconsFont10;
            this.BackGroundColor = Application.Instance.Themes.SelectedTheme.PrimaryBackColor;
            this.unChangedBrushBackGround.Color = Application.Instance.Themes.SelectedTheme.PrimaryTextColor;
            this.highLightBrush.Color = Application.Instance.Themes.SelectedTheme.AccentTextColor;
        }

        /// <summary>
        /// Performs application-defined tasks associated with freeing, releasing, or resetting unmanaged resources.
        /// </summary>
        public void Dispose()
        {
            // The colour resources are created in the constructor, so the null checks only matter
            // if Dispose runs on a partly built object.
            this.unchangedBrushFont?.Dispose();
            this.unChangedBrushBackGround?.Dispose();
            this.highLightBrush?.Dispose();
        }
    }
}
