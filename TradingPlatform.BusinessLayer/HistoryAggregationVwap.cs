using TradingPlatform.BusinessLayer.History.Aggregations;

namespace TradingPlatform.BusinessLayer;

/// <summary>VWAP points computed over the history of Parameters.Aggregation, one range per Period (or one for the whole request).</summary>
public partial class HistoryAggregationVwap : HistoryAggregation
{
    public HistoryAggregationVwapParameters Parameters { get; set; }

    public HistoryAggregationVwap(HistoryAggregationVwapParameters parameters = null)
        : base((parameters?.Aggregation ?? new HistoryAggregationTime(Period.MIN1)).HistoryType)
    {
        this.Parameters = parameters ?? new HistoryAggregationVwapParameters();
    }

    /// <summary>The price stream the VWAP is computed from: that of the base aggregation.</summary>
    public HistoryType GetHistoryType => this.Parameters.Aggregation?.HistoryType ?? this.HistoryType;

    public override Period GetPeriod => this.Parameters.Aggregation?.GetPeriod ?? Period.MIN1;
}
