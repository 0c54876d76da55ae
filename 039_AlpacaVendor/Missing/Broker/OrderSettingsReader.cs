using AlpacaVendor.Internal;
using TradingPlatform.BusinessLayer;

namespace AlpacaVendor.Broker
{
    /// <summary>
    /// AlpacaBroker's readers of the order settings under their obfuscated name: the part's SettingItemListExtensions
    /// (낒: the flag setting, 낿: the string setting).
    /// </summary>
    internal static class OrderSettingsReader
    {
        public static bool 낒(IList<SettingItem> settings) => settings.GetFlagSetting();

        public static string 낿(IList<SettingItem> settings) => settings.GetStringSetting();
    }
}
