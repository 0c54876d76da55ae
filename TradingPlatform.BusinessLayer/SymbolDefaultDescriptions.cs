using System.Globalization;

namespace TradingPlatform.BusinessLayer;

/// <summary>
/// Descriptions for well-known symbols that come without one: a currency pair (EURUSD, EUR/USD, EUR_USD...) is
/// described by the English names of its two ISO currencies.
/// </summary>
public static class SymbolDefaultDescriptions
{
    private static readonly Lazy<Dictionary<string, string>> currencyNames = new(() =>
    {
        var result = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
        foreach (var culture in CultureInfo.GetCultures(CultureTypes.SpecificCultures))
        {
            try
            {
                var region = new RegionInfo(culture.Name);
                result.TryAdd(region.ISOCurrencySymbol, region.CurrencyEnglishName);
            }
            catch (ArgumentException)
            {
            }
        }
        return result;
    });

    /// <summary>The description of the symbol, or an empty text where it is not a known one.</summary>
    public static string GetDefaultDescription(string symbolName)
    {
        if (string.IsNullOrEmpty(symbolName))
            return string.Empty;

        var letters = new string(symbolName.Where(char.IsLetter).ToArray());
        if (letters.Length != 6 || letters.Length != symbolName.Count(c => !char.IsPunctuation(c) && !char.IsWhiteSpace(c)))
            return string.Empty;

        var names = currencyNames.Value;
        return names.TryGetValue(letters[..3], out var baseName) && names.TryGetValue(letters[3..], out var quoteName)
            ? $"{baseName} vs {quoteName}"
            : string.Empty;
    }
}
