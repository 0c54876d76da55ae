namespace 낙;

using TradingPlatform.BusinessLayer;

// The wallet transfer (WalletTransferOperation) calls the part's form helpers under their hidden names.

/// <summary>VendorSettingsExtensions.TryGetSetting under its hidden name.</summary>
internal static class 낙넀
{
    public static bool 낿(IEnumerable<SettingItem> settings, out int value) => settings.TryGetSetting(out value);

    public static bool 낿(IEnumerable<SettingItem> settings, out string value) => settings.TryGetSetting(out value);

    public static bool 낿(IEnumerable<SettingItem> settings, out double value) => settings.TryGetSetting(out value);
}

/// <summary>SettingItemDoubleExtensions.FormatMaximum under its hidden name.</summary>
internal static class 낙낹
{
    public static string 낿(SettingItemDouble item) => item.FormatMaximum();
}

/// <summary>BinanceVendor.DoubleExtensions.ToString under its hidden name.</summary>
internal static class 낙냥
{
    public static string 낿(double value, string currency, int scale) => global::BinanceVendor.DoubleExtensions.ToString(value, currency, scale);
}
