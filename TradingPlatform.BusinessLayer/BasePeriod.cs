namespace TradingPlatform.BusinessLayer;

/// <summary>The unit a Period counts.</summary>
public enum BasePeriod
{
    Tick,
    Second,
    Minute,
    Hour,
    Day,
    Week,
    Month,
    Year,
    // the chart series' names: range bars, a session's bar, a custom (user-set) aggregation
    Range = 100,
    Session = 101,
    Custom = 102,
    // the TPO chart's separators: the bound below which a profile period shows session separators
    Min4 = 103,
    // 046's time frame screen: the unit below a second; below Second in order, as its callers compare
    Millisecond = -1,
    Hours2 = 104, // 046's screener: the 2-hour period its operands' period settings leave out
}
