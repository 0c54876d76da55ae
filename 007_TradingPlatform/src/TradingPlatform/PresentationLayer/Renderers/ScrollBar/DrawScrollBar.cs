/*
 * Paints scroll bar backgrounds and thumbs in colors taken from the selected theme. The static
 * constructor caches three theme colors and subscribes to theme changes to refresh them, so each
 * draw call reads the cached fields rather than the theme; the first use of any member of the
 * class runs that setup. The thumb color depends on ScrollState: Default uses the theme's
 * secondary text color and Hover its primary text color, while the background uses the middle back
 * color.
 */
using System.Drawing;
using TradingPlatform.PresentationLayer.Plugins;

namespace TradingPlatform.PresentationLayer.Renderers.ScrollBar
{
    public static class DrawScrollBar
    {
        public enum ScrollState
        {
            Default,
            Hover
        }
        public const int SCROLL_WIDTH = 4;

        private static Color backColor;
        private static Color defaultScrollColor;
        private static Color hoverScrollColor;

        static DrawScrollBar()
        {
            // The handler is attached once and never removed here, so the cached colors follow
            // every later theme switch for as long as the process runs.
            Application.Instance.Themes.SelectedThemeChanged += SelectedThemeChanged;
            SetThemeColors();
        }

        private static void SelectedThemeChanged(object sender, ThemesEventArgs e)
        {
            SetThemeColors();
        }

        private static void SetThemeColors()
        {
            defaultScrollColor = Application.Instance.Themes.SelectedTheme.SecondaryTextColor;
            hoverScrollColor = Application.Instance.Themes.SelectedTheme.PrimaryTextColor;
            backColor = Application.Instance.Themes.SelectedTheme.MiddleBackColor;
        }

        /// <summary>
        /// The alpha value goes to Color.FromArgb, so it must lie in 0..255 or FromArgb throws; the
        /// default of 255 paints the background fully opaque.
        /// </summary>
        public static void DrawScrollBackground(Graphics gr, Rectangle rect, int alpha = ScrollAnimationRenderer.TRANSPARENCY_FULLY_VISIBLE)
        {
            gr.FillRectangle(
                new SolidBrush(Color.FromArgb(alpha, backColor)),
                rect);
        }

        /// <summary>
        /// The thumb is drawn as a filled rounded rectangle with the argument 7 and an empty border
        /// color, and its fill takes the given alpha so it can follow a fade.
        /// </summary>
        public static void DrawVerticalScroll(Graphics gr, Rectangle scrollActiveRect, ScrollState state, int alpha = ScrollAnimationRenderer.TRANSPARENCY_FULLY_VISIBLE)
        {
            var mainColor = state == ScrollState.Default ?
                defaultScrollColor :
                hoverScrollColor;

            PaintersServices.CommonRenderers.RenderingImplementation.DrawRoundRectangle(
                gr,
                scrollActiveRect,
                7,
                -1.Q(),
                new SolidBrush(Color.FromArgb(alpha, mainColor)),
                Color.Empty,
                null,
                false);
        }

        /// <summary>
        /// Unlike the vertical variant, this takes no alpha, so the horizontal thumb is filled with
        /// the theme color as it is and never fades.
        /// </summary>
        public static void DrawHorisontalScroll(Graphics gr, Rectangle scrollActiveRect, ScrollState state)
        {
            var mainColor = state == ScrollState.Default ?
                defaultScrollColor :
                hoverScrollColor;

            PaintersServices.CommonRenderers.RenderingImplementation.DrawRoundRectangle(
                gr,
                scrollActiveRect,
                7,
                -1.Q(),
                new SolidBrush(mainColor),
                Color.Empty,
                null,
                false);
        }
    }
}
