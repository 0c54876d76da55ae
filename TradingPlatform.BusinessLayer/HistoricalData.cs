using System.Collections;

namespace TradingPlatform.BusinessLayer;

/// <summary>The history of a symbol for a request, oldest item first.</summary>
public partial class HistoricalData : IEnumerable<IHistoryItem>
{
    protected readonly List<IHistoryItem> items;

    public Symbol Symbol { get; }
    public HistoryAggregation Aggregation { get; }
    public DateTime FromTime { get; }
    public DateTime ToTime { get; }

    public virtual int Count
    {
        get
        {
            lock (this.items)
                return this.items.Count;
        }
    }

    public HistoricalData(Symbol symbol, HistoryRequestParameters parameters, IEnumerable<IHistoryItem> items)
    {
        this.Symbol = symbol;
        this.Aggregation = parameters?.Aggregation;
        this.FromTime = parameters?.FromTime ?? default;
        this.ToTime = parameters?.ToTime ?? default;
        this.items = items.OrderBy(i => i.TicksLeft).ToList();
    }

    public IEnumerator<IHistoryItem> GetEnumerator()
    {
        lock (this.items)
            return this.items.ToList().GetEnumerator();
    }

    IEnumerator IEnumerable.GetEnumerator() => this.GetEnumerator();
}
