namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>Stand-in for the string holder HtmlEvents the panels name (its texts are absent; 007's copy is internal
    /// and lacks Click): each member is a marker made from its name.</summary>
    internal static class HtmlEvents
    {
        public const string Click = "{HtmlEvents.Click}";
    }
}
