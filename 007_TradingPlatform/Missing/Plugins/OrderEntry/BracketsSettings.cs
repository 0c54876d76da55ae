namespace TradingPlatform.PresentationLayer.Plugins.OrderEntry
{
    // Names (HTML ids, event names, setting keys) the class uses and the repository lacks: each is a marker made from its name.
    partial class BracketsSettings
    {
        private const string StopLossSettingName = "{BracketsSettings.StopLossSettingName}";
        private const string TakeProfitSettingName = "{BracketsSettings.TakeProfitSettingName}";
    }
}
