namespace TradingPlatform.PresentationLayer.Plugins.OrderEntry
{
    // Names (HTML ids, event names, setting keys) the class uses and the repository lacks: each is a marker made from its name.
    partial class OrderEntryPlacingStrategyParameters
    {
        private const string PlacingStrategyNameSettingName = "{OrderEntryPlacingStrategyParameters.PlacingStrategyNameSettingName}";
        private const string PlacingStrategySettingsSettingName = "{OrderEntryPlacingStrategyParameters.PlacingStrategySettingsSettingName}";
    }
}
