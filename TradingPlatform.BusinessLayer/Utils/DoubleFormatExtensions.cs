using System.Globalization;

namespace TradingPlatform.BusinessLayer.Utils;

public static class DoubleFormatExtensions
{
    /// <summary>The value with that many decimal places, with or without thousands separators.</summary>
    public static string Format(this double value, int precision, bool withThousandsSeparator = false)
        => value.ToString((withThousandsSeparator ? "N" : "F") + Math.Max(0, precision), CultureInfo.InvariantCulture);

    /// <summary>The value with a step's precision; with none (null), with the decimals it has.</summary>
    public static string Format(this double value, int? precision)
        => precision.HasValue ? value.Format(precision.Value) : value.Format();
}
