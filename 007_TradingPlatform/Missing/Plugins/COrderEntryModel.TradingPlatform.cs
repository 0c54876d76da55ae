namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>Stand-in for the string holder COrderEntryModel (its texts are absent): each member is a marker made from its name.</summary>
    internal static class COrderEntryModel
    {
        public const string SettingItem = "{COrderEntryModel.SettingItem}";
        public const string Settings = "{COrderEntryModel.Settings}";
    }
}
