namespace TradingPlatform.BusinessLayer;

/// <summary>
/// A number setting as its editor sees it: its limits, step, precision and unit, and whether the trading editor (with
/// the symbol's steps) edits it. The whole-number and decimal settings are ones.
/// </summary>
public interface SettingItemNumber<T> where T : struct
{
    T Minimum { get; set; }
    T Maximum { get; set; }
    T Increment { get; set; }
    int DecimalPlaces { get; set; }
    string Dimension { get; set; }
    bool UseTradingNumeric { get; set; }
}

public partial class SettingItemInteger : SettingItemNumber<int>
{
    /// <summary>Whole numbers show no decimals.</summary>
    public int DecimalPlaces { get; set; }

    public bool UseTradingNumeric { get; set; }
}

public partial class SettingItemDouble : SettingItemNumber<double>
{
    public bool UseTradingNumeric { get; set; }
}
