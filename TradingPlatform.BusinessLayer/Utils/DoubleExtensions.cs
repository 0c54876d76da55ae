namespace TradingPlatform.BusinessLayer.Utils;

public static partial class DoubleExtensions
{
    /// <summary>True for NaN and for zero (a value that was not set).</summary>
    public static bool IsNanOrDefault(this double value) => double.IsNaN(value) || value == default;

    /// <summary>The value with as many decimals as it carries (up to 15), without trailing zeros.</summary>
    public static string FormatPriceWithMaxPrecision(this double value, IFormatProvider provider = null)
        => value.ToString("0.###############", provider ?? System.Globalization.CultureInfo.InvariantCulture);
}
