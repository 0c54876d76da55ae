namespace OptionAnalyticsPanel.Business;
/// <summary>
/// Scenario axis for what-if analysis.
/// </summary>
public enum WhatIfType
{
    VolatilityChange,
    TimeChange
}
