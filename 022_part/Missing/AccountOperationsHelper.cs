using BinanceVendor;
using TradingPlatform.BusinessLayer;

/// <summary>
/// The margin vendor's borrow and repay forms: their link text and amounts written as the part's own helpers write them,
/// and the asset and amount they read. (Their amount link is the trading vendor's BinanceTradingVendorBase.SetAmountToMaximum.)
/// </summary>
internal static class AccountOperationsHelper
{
    /// <summary>The link shows the maximum amount in the amount's asset: the part's SettingItemDoubleExtensions.FormatMaximum.</summary>
    public static string GetAmountLinkText(this SettingItemDoubleWithLink item) => 낙.SettingItemDoubleExtensions.FormatMaximum(item);

    /// <summary>The chosen asset; false where none is chosen.</summary>
    public static bool TryGetAsset(this IEnumerable<SettingItem> items, out string asset)
        => items.TryGetValue(CodeLang.cAsset, out asset) && !string.IsNullOrEmpty(asset);

    /// <summary>The amount entered; false where it is not above zero.</summary>
    public static bool TryGetAmount(this IList<SettingItem> items, out double amount)
        => items.TryGetValue(CodeLang.cAmount, out amount) && amount > 0;

    /// <summary>The value of the setting of that name while it is visible, else default.</summary>
    public static T GetVisibleValue<T>(this IList<SettingItem> items, string name) => items.GetVisibleValueOrDefault(default(T), name);

    /// <summary>A value rounded to 10^digits and written with the asset after it: the part's DoubleExtensions.ToString.</summary>
    public static string RoundToSignificant(this double value, string asset, int digits) => global::BinanceVendor.DoubleExtensions.ToString(value, asset, digits);

    public static string RoundToSignificant(this decimal value, string asset, int digits) => ((double)value).RoundToSignificant(asset, digits);

    /// <summary>The part's DecimalExtensions.ToDoubleWithNaN under the name the margin vendor calls.</summary>
    public static double ToDoubleOrDefault(this decimal? value, double defaultValue) => value.ToDoubleWithNaN(defaultValue);
}
