using BinanceVendor;
using TradingPlatform.BusinessLayer;

/// <summary>The margin vendor's borrow and repay forms: their amount link, and the asset and amount they read.</summary>
internal static class AccountOperationsHelper
{
    /// <summary>The amount link sets the amount to its maximum.</summary>
    public static void AmountItem_LinkClicked(object item)
    {
        if (item is SettingItemDouble amount)
            amount.Value = amount.Maximum;
    }

    /// <summary>The link shows the maximum amount in the amount's asset.</summary>
    public static string GetAmountLinkText(this SettingItemDoubleWithLink item) => item.Maximum.RoundToSignificant(item.Dimension, -8);

    /// <summary>The chosen asset; false where none is chosen.</summary>
    public static bool TryGetAsset(this IEnumerable<SettingItem> items, out string asset)
        => items.TryGetValue(CodeLang.cAsset, out asset) && !string.IsNullOrEmpty(asset);

    /// <summary>The amount entered; false where it is not above zero.</summary>
    public static bool TryGetAmount(this IList<SettingItem> items, out double amount)
        => items.TryGetValue(CodeLang.cAmount, out amount) && amount > 0;

    /// <summary>The value of the setting of that name while it is visible, else default.</summary>
    public static T GetVisibleValue<T>(this IList<SettingItem> items, string name) => items.GetVisibleValueOrDefault(default(T), name);

    /// <summary>A value rounded to 10^digits, written with that many decimals and the asset after it.</summary>
    public static string RoundToSignificant(this double value, string asset, int digits)
        => $"{Math.Round(value, -digits).ToString("F" + -digits, System.Globalization.CultureInfo.InvariantCulture)} {asset}".TrimEnd();

    public static string RoundToSignificant(this decimal value, string asset, int digits) => ((double)value).RoundToSignificant(asset, digits);

    /// <summary>The part's DecimalExtensions.ToDoubleWithNaN under the name the margin vendor calls.</summary>
    public static double ToDoubleOrDefault(this decimal? value, double defaultValue) => value.ToDoubleWithNaN(defaultValue);
}
