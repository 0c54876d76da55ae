namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>Stand-in for the string holder MouseEvent (its texts are absent): each member is a marker made from its name.</summary>
    internal static class MouseEvent
    {
        public const string MouseLeftClick = "{MouseEvent.MouseLeftClick}";
    }
}
