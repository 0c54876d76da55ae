namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>Stand-in for the string holder CPlaceOrderCustomHotkeyInformation (its texts are absent): each member is a marker made from its name.</summary>
    internal static class CPlaceOrderCustomHotkeyInformation
    {
        public const string OrderParameters = "{CPlaceOrderCustomHotkeyInformation.OrderParameters}";
    }
}
