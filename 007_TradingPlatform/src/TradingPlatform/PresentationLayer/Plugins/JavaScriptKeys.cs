namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>
    /// This class is containts constast keys.
    /// </summary>
    public static class JavaScriptKeys
    {
        /// <summary>
        /// Sender was pressected 'enter key'.
        /// </summary>
        public const string KEY_ENTER = "Enter";
        /// <summary>
        /// Sender was pressected 'escape key'.
        /// </summary>
        public const string KEY_ESCAPE = "Escape";
    }
}
