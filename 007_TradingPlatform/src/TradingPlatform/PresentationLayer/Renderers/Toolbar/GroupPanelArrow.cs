/*
 * Draws a fixed 180 by 16 rounded box with an arrow image stretched inside it, using the theme's
 * middle background color for fill and border. The static constructor loads two arrow images from
 * embedded resources once for all instances. OnThemeChanged rebuilds the brush and pen and picks
 * the white or the black image by theme brightness. CalcClientRectangle calls OnThemeChanged on
 * every layout pass, so Draw always uses the current theme.
 */
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using System.Drawing;
using System.Reflection;

namespace TradingPlatform.PresentationLayer.Renderers.Toolbar
{
    internal class GroupPanelArrow : ToolBarRendererBaseItem
    {
        private Brush bgBrush;
        private Pen borderPen;

        /// <summary>
        /// Static, so the image picked in OnThemeChanged applies to every instance, not just the
        /// one being themed.
        /// </summary>
        private static Image imgArrowLeft;
        private static Image imgArrowRight;
        private static Image imgArrowLeftBlack;
        static GroupPanelArrow()
        {
            try
            {
                var asm = Assembly.GetExecutingAssembly();
                using (var stream = asm.GetManifestResourceStream(asm.GetName().Name + ".Resources.img_arrow_right_white.png"))
                using (var source = new Bitmap(stream))
                {
                    // The bitmap is copied because a GDI+ bitmap built from a stream needs that
                    // stream kept open, and both are disposed at the end of the using block.
                    imgArrowRight = new Bitmap(source);
                }
                using (var stream = asm.GetManifestResourceStream(asm.GetName().Name + ".Resources.img_arrow_left_black.png"))
                using (var source = new Bitmap(stream))
                {
                    imgArrowLeftBlack = new Bitmap(source);
                }

                // Starts with the white arrow until a theme is applied.
                imgArrowLeft = imgArrowRight;
            }
            catch { }
        }


        public override void CalcClientRectangle(int x, int y, Graphics gr)
        {
            OnThemeChanged();
            ClientRectangle.X = x;
            ClientRectangle.Y = y;
            ClientRectangle.Width = 180;
            ClientRectangle.Height = 16;
        }

        public override void Draw(Graphics gr)
        {
            base.Draw(gr);
            if (!Visible)
                return;
            DrawingHelpers.GraphicsDrawingExtensions.DrawRoundedRectangle(gr, ClientRectangle, 3, string.Empty, bgBrush, Color.Empty, borderPen, false, TradingPlatform.PresentationLayer.Renderers.Chart.Utils.StringFormatCenterCenter, null, false, false, 2);
            // Insets the image 4 px left and right, 3 px at the top and 2 px at the bottom; for a
            // 180 by 16 box it is drawn 172 by 11 at (X+4, Y+3).
            gr.DrawImage(imgArrowLeft, new Rectangle(ClientRectangle.X + 4, ClientRectangle.Y + 3, ClientRectangle.Width - 8, ClientRectangle.Height - 5));
        }

        public override void OnThemeChanged()
        {
            base.OnThemeChanged();
            bgBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.MiddleBackColor);
            borderPen = new Pen(Application.Instance.Themes.SelectedTheme.MiddleBackColor);
            // A brightness under 0.5 means a dark theme, which gets the white arrow; a lighter
            // theme gets the black one.
            if (Application.Instance.Themes.SelectedTheme.PrimaryBackColor.GetBrightness() < 0.5f)
                imgArrowLeft = imgArrowRight;
            else
                imgArrowLeft = imgArrowLeftBlack;
        }
    }
}
