/*
 * Adds two fixed order-form items, a string and a boolean, to a platform setting list and reads
 * their values back by the same keys. Each Add method returns the list it was given, so calls can
 * be chained off GetOrderSettings.
 */
using TradingPlatform.BusinessLayer;

namespace AlpacaVendor.Internal
{
    internal static class SettingItemListExtensions
    {
        public static IList<SettingItem> AddStringSetting(this IList<SettingItem> settings, int sortIndex)
        {
            IList<SettingItem> items = settings;
            SettingItemString settingItem = new SettingItemString(a.g.낡(), string.Empty, sortIndex);
            settingItem.Text = loc._(a.g.낡(), null, a.g.낲());
            items.Add(settingItem);
            return settings;
        }

        public static string GetStringSetting(this IList<SettingItem> settings)
        {
            // The key here must stay identical to the one AddStringSetting builds, or the stored
            // value will not be found.
            return settings.GetValueOrDefault(string.Empty, a.g.낡());
        }

        public static IList<SettingItem> AddFlagSetting(this IList<SettingItem> settings, int sortIndex)
        {
            IList<SettingItem> items = settings;
            SettingItemBoolean settingItem = new SettingItemBoolean(a.g.낕(), false, sortIndex);
            // The label comes from a different call than the key; GetFlagSetting reads by the key
            // a.g.낕(), so only the key must match.
            settingItem.Text = loc._(a.g.낢(), null, a.g.낲());
            items.Add(settingItem);
            return settings;
        }

        public static bool GetFlagSetting(this IList<SettingItem> settings)
        {
            return settings.GetValueOrDefault(false, a.g.낕());
        }
    }
}
