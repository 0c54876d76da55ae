using System.Globalization;

namespace HyperliquidVendor;

/// <summary>
/// Parses the exchange's decimal strings (invariant culture); empty or malformed text gives the fallback.
/// </summary>
internal static class NumberParser
{
    public static double ParseOrDefault(string text, double fallback)
        => double.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, out var v) ? v : fallback;

    public static double? ParseOrDefault(string text, double? fallback)
        => double.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, out var v) ? v : fallback;
}
