namespace TradingPlatform.BusinessLayer.History.Storage;

/// <summary>Which history a local storage entry holds: a symbol and the aggregation its items were built with.</summary>
public class HistoryDescription
{
    public string SymbolId { get; }
    public HistoryAggregation Aggregation { get; }

    public HistoryDescription(string symbolId, HistoryAggregation aggregation)
    {
        this.SymbolId = symbolId;
        this.Aggregation = aggregation;
    }

    public override string ToString() => $"{this.SymbolId} {this.Aggregation?.Name}";
}
