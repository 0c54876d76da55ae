namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>Stand-in for the string holder CSS (its texts are absent): each member is a marker made from its name.</summary>
    internal static class CSS
    {
        public const string OrderPanelLinkingId = "{CSS.OrderPanelLinkingId}";
    }
}
