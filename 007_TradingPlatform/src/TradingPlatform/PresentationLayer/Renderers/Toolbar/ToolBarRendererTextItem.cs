/*
 * Draws a fixed-size toolbar badge filled with the theme's middle background colour, with one of
 * two embedded bitmaps inside it, chosen by how dark the theme is. The static constructor loads
 * both images once for the type. OnThemeChanged picks between them and rebuilds the brush and pen,
 * and CalcClientRectangle calls it on every layout pass so Draw uses the current theme. The image
 * fields are static, so the choice made by one instance applies to all of them.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Toolbar
{
    using System.Drawing;
    using System.IO;
    using System.Reflection;
    using Plugins;

    using Utils = TradingPlatform.PresentationLayer.Renderers.Chart.Utils;

    /// <summary>
    /// toolbar item that shows an image
    /// </summary>
    class ToolBarRendererTextItem : ToolBarRendererBaseItem
    {
        /// <summary>
        /// Shared by all instances; OnThemeChanged sets it and Draw reads it.
        /// </summary>
        private static Image currentImage;
        private static Image darkThemeImage;
        private static Image lightThemeImage;

        private Brush backColorBrush;
        private Pen border;

        #region Caching

        /// <summary>
        /// Initializes the <see cref="ToolBarRendererTextItem"/> class.
        /// </summary>
        static ToolBarRendererTextItem()
        {
            // Any failure while loading a resource is swallowed, so an image not yet assigned
            // stays null.
            try
            {
                Assembly thisExe = Assembly.GetExecutingAssembly();
                // The resource name is the assembly's simple name followed by a suffix.
                using (Stream file = thisExe.GetManifestResourceStream(thisExe.GetName().Name + g.qf.냣냫()))
                    ToolBarRendererTextItem.darkThemeImage = new Bitmap(file);
            
                using (Stream file = thisExe.GetManifestResourceStream(thisExe.GetName().Name + g.qf.냣넀()))
                    ToolBarRendererTextItem.lightThemeImage = new Bitmap(file);

                // The dark image is the default until OnThemeChanged runs.
                ToolBarRendererTextItem.currentImage = ToolBarRendererTextItem.darkThemeImage;
            }
            catch
            {
                // ignored
            }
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
            // Refreshes the theme here so the brush, pen and image match the selected theme before
            // each draw.
            this.OnThemeChanged();

            this.ClientRectangle.X = x;
            this.ClientRectangle.Y = y;
            this.ClientRectangle.Width = 344;
            this.ClientRectangle.Height = 16;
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

            난.난낸.낿(gr, this.ClientRectangle, 3, string.Empty, this.backColorBrush,
                Color.Empty, this.border, false, Utils.StringFormatCenterCenter, null, false, false, 2);

            // The image is inset 4 px on the left and right, 3 px at the top and 2 px at the
            // bottom; with 344x16 bounds it gets 336x11, spanning Y+3 to Y+14.
            gr.DrawImage(currentImage, new Rectangle(this.ClientRectangle.X + 4, this.ClientRectangle.Y + 3, this.ClientRectangle.Width - 8, this.ClientRectangle.Height - 5));
        }

        /// <summary>
        /// Called when [theme changed].
        /// </summary>
        public override void OnThemeChanged()
        {
            base.OnThemeChanged();

            this.backColorBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.MiddleBackColor);
            this.border = new Pen(Application.Instance.Themes.SelectedTheme.MiddleBackColor);

            // GetBrightness returns HSL lightness in 0..1, so a background below 0.5 counts as
            // dark and selects the dark-theme image.
            if (Application.Instance.Themes.SelectedTheme.PrimaryBackColor.GetBrightness() < 0.5f)
                currentImage = darkThemeImage;
            else
                currentImage = lightThemeImage;
        }

        #endregion
    }
}
