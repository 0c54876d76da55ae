namespace TradingPlatform.PresentationLayer.Plugins.Renderers.Chart.Chart.Tools.View.TradingTools.Controls
{
    /// <summary>
    /// Text position corrections for glyph drawing
    /// </summary>
    internal static class Global
    {
        /// <summary>
        /// Vertical text correction depending on the glyph font size
        /// </summary>
        internal static int GetTextYCorrection(float glyphFontSize)
        {
            // Glyph fonts under 15 points move the glyph down 1 pixel and larger ones 2 pixels;
            // for example 12f gives 1 and 15f gives 2.
            if (glyphFontSize < 15f)
                return 1;

            return 2;
        }

        /// <summary>
        /// Horizontal text correction
        /// </summary>
        internal static int GetTextXCorrection()
        {
            return 1;
        }
    }
}
