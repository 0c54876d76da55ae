namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>Stand-in for the string holder HtmlEvents (its texts are absent): each member is a marker made from its name.</summary>
    internal static class HtmlEvents
    {
        public const string Blur = "{HtmlEvents.Blur}";
        public const string Change = "{HtmlEvents.Change}";
        public const string Focus = "{HtmlEvents.Focus}";
        public const string Input = "{HtmlEvents.Input}";
        public const string KeyDown = "{HtmlEvents.KeyDown}";
        public const string Wheel = "{HtmlEvents.Wheel}";
    }
}
