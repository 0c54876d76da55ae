namespace TradingPlatform.BusinessLayer;

/// <summary>The kinds of history aggregation the platform offers (the user picks one for a chart).</summary>
public sealed partial class HistoryAggregationsManager
{
    private readonly List<HistoryAggregation> all = new()
    {
        new HistoryAggregationTick(HistoryType.Last),
        new HistoryAggregationTime(Period.MIN1),
    };

    public HistoryAggregation[] All
    {
        get
        {
            _ = this.builtKinds.Value;
            lock (this.all)
                return this.all.ToArray();
        }
    }

    public void Register(HistoryAggregation aggregation)
    {
        lock (this.all)
            if (this.all.All(a => a.Name != aggregation.Name))
                this.all.Add(aggregation);
    }
}

public sealed partial class Core
{
    private HistoryAggregationsManager historyAggregations;

    public HistoryAggregationsManager HistoryAggregations => this.historyAggregations ??= new HistoryAggregationsManager();
}
