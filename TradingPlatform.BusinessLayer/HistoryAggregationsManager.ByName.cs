namespace TradingPlatform.BusinessLayer;

public sealed partial class HistoryAggregationsManager
{
    /// <summary>A new instance of the offered aggregation of that name (its own copy, to set parameters on), or null; the
    /// name is its Name or its Title (046's time frame screen lists the kinds by their titles: "Time", "Tick"...).</summary>
    public HistoryAggregation this[string name] => this.All.FirstOrDefault(a => a.Name == name || a.Title == name)?.Clone() as HistoryAggregation;
}
