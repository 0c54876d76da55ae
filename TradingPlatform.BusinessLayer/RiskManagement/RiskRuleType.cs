using System.ComponentModel;

namespace TradingPlatform.BusinessLayer.RiskManagement;

/// <summary>The kinds of risk rules a plan holds (one rule of each kind at most).</summary>
public enum RiskRuleType
{
    [Description("Max order quantity")] OrderQuantityLimiter,
    [Description("Max working orders quantity per symbol")] SymbolOrderQuantityLimiter,
    [Description("Max positions quantity")] PositionQuantityLimiter,
    [Description("Max position quantity per symbol")] SymbolPositionQuantityLimiter,
    [Description("Max positions quantity by side")] PositionQuantityBySideLimiter,
    [Description("Max position quantity per symbol by side")] SymbolPositionQuantityBySideLimiter,
    [Description("Realized loss limit")] RealizedPNLLimiter,
    [Description("Daily loss limit")] RealizedDailyPNLLimiter,
    [Description("Weekly loss limit")] RealizedWeeklyPNLLimiter,
    [Description("Monthly loss limit")] RealizedMonthlyPNLLimiter,
    [Description("Open loss limit")] UnrealizedPNLLimiter,
    [Description("Total loss limit")] TotalPNLLimiter,
    [Description("Min account balance")] AccountValueLimiter,
    [Description("Min account balance or equity")] AccountValueOrLimiter,
    [Description("Min account balance and equity")] AccountValueAndLimiter,
    [Description("Max open positions")] PositionsHoldingLimiter,
    [Description("Trading time")] TradingTimeLimiter,
    [Description("Auto action")] AutoAction,
    [Description("Max data latency")] DataLatencyLimiter,
}
