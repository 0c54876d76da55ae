using TradingPlatform.BusinessLayer.PowerTrades;

namespace TradingPlatform.BusinessLayer;

/// <summary>Power-trades zones found in the trades (Last ticks) by the filters of Parameters.</summary>
public partial class HistoryAggregationPowerTrades : HistoryAggregation
{
    public PowerTradesParameters Parameters { get; set; }

    public HistoryAggregationPowerTrades(PowerTradesParameters parameters = null)
        : base(HistoryType.Last)
    {
        this.Parameters = parameters ?? new PowerTradesParameters();
    }
}
