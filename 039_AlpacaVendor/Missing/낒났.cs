using AlpacaVendor.Internal;
using TradingPlatform.BusinessLayer;

namespace 낒
{
    /// <summary>
    /// AlpacaBroker's readers of the order settings under their obfuscated name: the part's SettingItemListExtensions
    /// (낒: the flag setting, 낿: the string setting).
    /// </summary>
    internal static class 낒났
    {
        public static bool 낒(IList<SettingItem> settings) => settings.GetFlagSetting();

        public static string 낿(IList<SettingItem> settings) => settings.GetStringSetting();
    }
}
