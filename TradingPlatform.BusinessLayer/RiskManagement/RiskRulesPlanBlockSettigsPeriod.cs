using System.ComponentModel;

namespace TradingPlatform.BusinessLayer.RiskManagement;

/// <summary>How long a plan's settings stay locked once one of its rules refused an order (the value: seconds; once:
/// for good).</summary>
public enum RiskRulesPlanBlockSettigsPeriod
{
    [Description("2 hours")] TwoMhours = 7200,
    [Description("Day")] Day = 86400,
    [Description("Week")] Week = 604800,
    [Description("Month")] Month = 2592000,
    [Description("Quarter")] Quarter = 7862400,
    [Description("Half a year")] Semiannual = 15724800,
    [Description("Year")] Year = 31536000,
    [Description("Once (no end)")] once = int.MaxValue,
}
