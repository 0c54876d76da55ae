namespace 낙;

using TradingPlatform.BusinessLayer;

internal static class VendorSettingsExtensions
{
    public static bool TryGetSetting(this IEnumerable<SettingItem> settings, out int value) => settings.TryGetValue("낒", out value);
    /// <summary>
    /// An empty string counts as not set.
    /// </summary>
    public static bool TryGetSetting(this IEnumerable<SettingItem> settings, out string value) => settings.TryGetValue("낿", out value) && !string.IsNullOrEmpty(value);
    public static bool TryGetSetting(this IEnumerable<SettingItem> settings, out double value) => settings.TryGetValue("낾", out value);
}
