namespace TradingPlatform.BusinessLayer;

public sealed partial class HistoryAggregationsManager
{
    /// <summary>A new instance of the offered aggregation of that name (its own copy, to set parameters on), or null.</summary>
    public HistoryAggregation this[string name] => this.All.FirstOrDefault(a => a.Name == name)?.Clone() as HistoryAggregation;
}
