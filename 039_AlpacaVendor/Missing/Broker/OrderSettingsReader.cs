using AlpacaVendor.Internal;
using TradingPlatform.BusinessLayer;

namespace AlpacaVendor.Broker
{
    /// <summary>
    /// AlpacaBroker's readers of the order settings: the part's SettingItemListExtensions
    /// (the flag setting and the string setting).
    /// </summary>
    internal static class OrderSettingsReader
    {
        public static bool GetFlagSetting(IList<SettingItem> settings) => settings.GetFlagSetting();

        public static string GetStringSetting(IList<SettingItem> settings) => settings.GetStringSetting();
    }
}
