namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>Stand-in for the string holder ActionNames (its texts are absent): each member is a marker made from its name.</summary>
    internal static class ActionNames
    {
        public const string customActionEditor = "{ActionNames.customActionEditor}";
        public const string orderEntry = "{ActionNames.orderEntry}";
        public const string placeBuyMarket = "{ActionNames.placeBuyMarket}";
        public const string sendWebhook = "{ActionNames.sendWebhook}";
        public const string symbolFilter = "{ActionNames.symbolFilter}";
    }
}
