namespace TradingPlatform.PresentationLayer.Plugins.OrderEntry
{
    // Names (HTML ids, event names, setting keys) the class uses and the repository lacks: each is a marker made from its name.
    partial class OrderEntryModel
    {
        private const string BracketsParameterSettingName = "{OrderEntryModel.BracketsParameterSettingName}";
        private const string OrderParameterSettingName = "{OrderEntryModel.OrderParameterSettingName}";
        private const string PlacingStrategySettingName = "{OrderEntryModel.PlacingStrategySettingName}";
    }
}
