namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>Stand-in for the string holder StaticIds (its texts are absent): each member is a marker made from its name.</summary>
    internal static class StaticIds
    {
        public const string QCPS_SCROLL_INVOKER = "{StaticIds.QCPS_SCROLL_INVOKER}";
    }
}
