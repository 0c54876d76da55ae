namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>
    /// This interface is provide function for making screenshot.
    /// </summary>
    public interface IMakeScreenshot
    {
        /// <summary>
        /// Save screen shot to clipboard. Full screen.
        /// </summary>
        /// <param name="window">Window for copy screenshot.</param>
        void SaveScreentshotToClipboard(INativeWindow window);
    }
}
