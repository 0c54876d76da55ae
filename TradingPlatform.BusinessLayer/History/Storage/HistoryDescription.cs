namespace TradingPlatform.BusinessLayer.History.Storage;

/// <summary>Which history a local storage entry holds: a symbol and the aggregation its items were built with.</summary>
public class HistoryDescription
{
    public string SymbolId { get; }
    public HistoryAggregation Aggregation { get; }

    // the parameter names 046's historical symbols screen passes by name (id:, agregation:)
    public HistoryDescription(string id, HistoryAggregation agregation)
    {
        this.SymbolId = id;
        this.Aggregation = agregation;
    }

    public override string ToString() => $"{this.SymbolId} {this.Aggregation?.Name}";
}
