namespace OptionAnalyticsPanel.Business;
/// <summary>
/// Scenario axis for what-if analysis.
/// </summary>
public enum WhatIfType
{
    VolatilityChange,
    TimeChange,
    // the names the what-if line list uses
    Volatility = VolatilityChange,
    Time = TimeChange,
    TimeTick = TimeChange // the what-if popup's name
}
