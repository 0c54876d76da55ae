namespace TradingPlatform.PresentationLayer.Renderers.Toolbar
{
    using System.Drawing;
    using Plugins;

    /// <summary>
    /// Separator's class
    /// </summary>
    public class ToolBarRendererSeparatorItem : ToolBarRendererBaseItem
    {
        private Brush separatorBrush;
        private int size;
        private int startCoord;

        /// <summary>
        /// Gets or sets the separator brush.
        /// </summary>
        /// <value>
        /// The separator brush.
        /// </value>
        public Brush SeparatorBrush 
        { 
            get => this.separatorBrush; 
            set => this.separatorBrush = value; 
        }
        
        /// <summary>
        /// Gets or sets the size.
        /// </summary>
        /// <value>
        /// The size.
        /// </value>
        public int Size 
        { 
            get => this.size; 
            set => this.size = value;
        }

        /// <summary>
        /// Gets or sets the start coord.
        /// </summary>
        /// <value>
        /// The start coord.
        /// </value>
        public int StartCoord 
        { 
            get => this.startCoord; 
            set => this.startCoord = value; 
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="ToolBarRendererSeparatorItem"/> class.
        /// </summary>
        public ToolBarRendererSeparatorItem()
        {
            // Calling this from the constructor means SeparatorBrush is never null when Draw runs.
            this.OnThemeChanged();
        }

        /// <summary>
        /// Draws the specified gr.
        /// </summary>
        /// <param name="gr">The gr.</param>
        public override void Draw(Graphics gr)
        {
            base.Draw(gr);
            gr.FillRectangle(this.SeparatorBrush, this.ClientRectangle);
        }

        #region Overrides of ToolBarRendererBaseItem

        /// <summary>
        /// Calcs the client rectangle.
        /// </summary>
        /// <param name="x">The x.</param>
        /// <param name="y">The y.</param>
        /// <param name="gr">The gr.</param>
        public override void CalcClientRectangle(int x, int y, Graphics gr)
        {
            base.CalcClientRectangle(x, y, gr);

            // On a top toolbar the separator is a vertical line one pixel wide and Size tall;
            // otherwise it is a horizontal line one pixel high and Size wide.
            if (this.parentToolbar.PlacingType == ToolBarRendererPlacingType.Top)
            {
                this.ClientRectangle.X = x;
                this.ClientRectangle.Y = y;
                this.ClientRectangle.Width = 1;
                // Size must be set before layout, because at zero the separator has no extent and
                // nothing is drawn.
                this.ClientRectangle.Height = this.Size;
            }
            else
            {
                this.ClientRectangle.X = x;
                this.ClientRectangle.Y = y;
                this.ClientRectangle.Height = 1;
                this.ClientRectangle.Width = this.Size;
            }
        }

        #endregion

        #region Overrides of ToolBarRendererBaseItem

        /// <summary>
        /// Called when [theme changed].
        /// </summary>
        public override void OnThemeChanged()
        {
            base.OnThemeChanged();
            // A new brush is made on each theme change and the old one is dropped without being
            // disposed.
            this.SeparatorBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.PrimaryBorderColor);
        }

        #endregion
    }
}
