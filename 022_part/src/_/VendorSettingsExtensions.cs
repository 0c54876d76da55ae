/*
 * Typed setting lookups: each overload reads one setting by a key from a per-type call and reports
 * success, and the string overload also fails on null or empty values.
 */
namespace 낙;

using TradingPlatform.BusinessLayer;

internal static class VendorSettingsExtensions
{
    public static bool TryGetSetting(this IEnumerable<SettingItem> settings, out int value) => settings.TryGetValue(a.co.낒낢(), out value);
    public static bool TryGetSetting(this IEnumerable<SettingItem> settings, out string value) => settings.TryGetValue(a.co.낒낶(), out value) && !string.IsNullOrEmpty(value);
    public static bool TryGetSetting(this IEnumerable<SettingItem> settings, out double value) => settings.TryGetValue(a.co.낒낾(), out value);
}
