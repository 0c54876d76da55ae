namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>Stand-in for the string holder BrowserEvents (its texts are absent): each member is a marker made from its name.</summary>
    internal static class BrowserEvents
    {
        public const string Blur = "{BrowserEvents.Blur}";
        public const string Change = "{BrowserEvents.Change}";
        public const string Focus = "{BrowserEvents.Focus}";
        public const string FocusOut = "{BrowserEvents.FocusOut}";
        public const string Input = "{BrowserEvents.Input}";
    }
}
