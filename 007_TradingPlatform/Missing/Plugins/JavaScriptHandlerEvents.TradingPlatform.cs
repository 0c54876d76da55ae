namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>Stand-in for the string holder JavaScriptHandlerEvents (its texts are absent): each member is a marker made from its name.</summary>
    internal static class JavaScriptHandlerEvents
    {
        public const string Change = "{JavaScriptHandlerEvents.Change}";
        public const string Click = "{JavaScriptHandlerEvents.Click}";
        public const string ContextMenu = "{JavaScriptHandlerEvents.ContextMenu}";
        public const string KeyPress = "{JavaScriptHandlerEvents.KeyPress}";
        public const string MouseDown = "{JavaScriptHandlerEvents.MouseDown}";
    }
}
