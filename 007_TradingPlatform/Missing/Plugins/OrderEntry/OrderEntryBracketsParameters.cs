namespace TradingPlatform.PresentationLayer.Plugins.OrderEntry
{
    // Names (HTML ids, event names, setting keys) the class uses and the repository lacks: each is a marker made from its name.
    partial class OrderEntryBracketsParameters
    {
        private const string BracketsModeSettingName = "{OrderEntryBracketsParameters.BracketsModeSettingName}";
        private const string MultipleBracketsSettingName = "{OrderEntryBracketsParameters.MultipleBracketsSettingName}";
        private const string SingleBracketsSettingName = "{OrderEntryBracketsParameters.SingleBracketsSettingName}";
    }
}
