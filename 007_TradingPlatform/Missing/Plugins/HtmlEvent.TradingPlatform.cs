namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>Stand-in for the string holder HtmlEvent (its texts are absent): each member is a marker made from its name.</summary>
    internal static class HtmlEvent
    {
        public const string Click = "{HtmlEvent.Click}";
        public const string Focus = "{HtmlEvent.Focus}";
    }
}
