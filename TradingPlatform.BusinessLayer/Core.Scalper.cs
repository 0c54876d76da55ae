using System.Globalization;

namespace TradingPlatform.BusinessLayer;

/// <summary>
/// The ladder's position info asks the core for its label keys (Language), the language it shows them in
/// (Languages), the default font and number shortening for values wider than their tile.
/// </summary>
public sealed partial class Core
{
    public CoreLanguageLabels Language { get; } = new();

    public CoreLanguages Languages { get; } = new();

    /// <summary>The platform's default font family (the system's sans-serif family).</summary>
    public string DefaultFontName => System.Drawing.FontFamily.GenericSansSerif.Name;

    /// <summary>Set when numbers are to be shown short wherever they are drawn (no room for full numbers).</summary>
    public bool NoEnoughSpaceToDisplayFullNumber { get; set; }

    /// <summary>
    /// A value shortened to thousands (K), millions (M) or billions (B) with two decimals when forced and the value is
    /// at least a thousand; else the formatted text as given.
    /// </summary>
    public string ShortenNumberForDisplay(double value, string formatted, bool forced = false)
    {
        if (!forced || double.IsNaN(value))
            return formatted;
        double abs = Math.Abs(value);
        (double div, string suffix) = abs >= 1e9 ? (1e9, "B") : abs >= 1e6 ? (1e6, "M") : abs >= 1e3 ? (1e3, "K") : (1, "");
        return suffix.Length == 0 ? formatted : (value / div).ToString("0.##", CultureInfo.InvariantCulture) + suffix;
    }
}

/// <summary>The label keys of the position info (each key is its own name; the texts are not loaded).</summary>
public class CoreLanguageLabels
{
    public string LABEL_AVERAGE_OPEN_PRICE => nameof(LABEL_AVERAGE_OPEN_PRICE);
    public string LABEL_BE_AT => nameof(LABEL_BE_AT);
    public string LABEL_BREAKEVEN_LEVEL => nameof(LABEL_BREAKEVEN_LEVEL);
    public string LABEL_GROSS_PL => nameof(LABEL_GROSS_PL);
    public string LABEL_LIQUIDATION_PRICE_2 => nameof(LABEL_LIQUIDATION_PRICE_2);
    public string LABEL_LONG_QUANTITY => nameof(LABEL_LONG_QUANTITY);
    public string LABEL_NET_PL => nameof(LABEL_NET_PL);
    public string LABEL_NET_PL_PERCENT => nameof(LABEL_NET_PL_PERCENT);
    public string LABEL_NET_QUANTITY => nameof(LABEL_NET_QUANTITY);
    public string LABEL_NO_DATA => nameof(LABEL_NO_DATA);
    public string LABEL_POINTS2 => nameof(LABEL_POINTS2);
    public string LABEL_POINTS_POINT => nameof(LABEL_POINTS_POINT);
    public string LABEL_QUANTITY_AT_AVERAGE_OPEN_PRICE => nameof(LABEL_QUANTITY_AT_AVERAGE_OPEN_PRICE);
    public string LABEL_SHORT_QUANTITY => nameof(LABEL_SHORT_QUANTITY);
    public string LABEL_TICKS_2 => nameof(LABEL_TICKS_2);
    public string LABEL_VISIBLE => nameof(LABEL_VISIBLE);
    public string LABLE_GROSS_PL_PERCENT => nameof(LABLE_GROSS_PL_PERCENT);
    public string THE_QTY => nameof(THE_QTY);
}

/// <summary>The languages a label can be asked in.</summary>
public class CoreLanguages
{
    public Language ENGLISH => BusinessLayer.Language.en;
}

public static partial class loc
{
    /// <summary>The text of a key in the given language (the key itself: no texts are loaded).</summary>
    public static string _(string key, Language variables) => key;
}

/// <summary>Rule names the ladder asks the rules manager about.</summary>
public static class KnownRules
{
    public const string AllowLiquidationPrice = nameof(AllowLiquidationPrice);
}

/// <summary>Market data rules (the position info asks whether the account may see market data).</summary>
public static class MarketDataRule
{
    public const string General = "MarketDataRule." + nameof(General);
}
