namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers.CustomActions
{
    /// <summary>Stand-in for the string holder LocalIdentifiers (its texts are absent): each member is a marker made from its name.</summary>
    internal static class LocalIdentifiers
    {
        public const string Callback = "{LocalIdentifiers.Callback}";
        public const string CustomizableComponent = "{LocalIdentifiers.CustomizableComponent}";
        public const string FilterType = "{LocalIdentifiers.FilterType}";
        public const string FilterTypeAll = "{LocalIdentifiers.FilterTypeAll}";
        public const string FilterTypeCurrent = "{LocalIdentifiers.FilterTypeCurrent}";
        public const string FilterTypeDropDown = "{LocalIdentifiers.FilterTypeDropDown}";
        public const string FilterTypeSymbol = "{LocalIdentifiers.FilterTypeSymbol}";
        public const string OrderEntryModel = "{LocalIdentifiers.OrderEntryModel}";
        public const string SettingsResources = "{LocalIdentifiers.SettingsResources}";
        public const string Symbol = "{LocalIdentifiers.Symbol}";
        public const string SymbolLookup = "{LocalIdentifiers.SymbolLookup}";
        public const string WebhookActionSettingsButton = "{LocalIdentifiers.WebhookActionSettingsButton}";
    }
}
