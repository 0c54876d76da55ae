namespace TradingPlatform.BusinessLayer;

/// <summary>What history to load: the symbol, the aggregation and the period (UTC).</summary>
public partial class HistoryRequestParameters
{
    public Symbol Symbol { get; set; }
    public string SymbolId { get; set; }
    public HistoryAggregation Aggregation { get; set; }
    public DateTime FromTime { get; set; }
    public DateTime ToTime { get; set; }
    public bool ForceReload { get; set; }
    public CancellationToken CancellationToken { get; set; }
}
