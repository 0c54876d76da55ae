using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace Indicators.Tests;

/// <summary>
/// The tests' market: a vendor the core finds in the test's folder and connects like any other. Each test adds its own
/// symbol with its own bars and trades; history requests are answered from them, and PushLast sends a live trade.
/// </summary>
public class IndicatorsTestVendor : Vendor
{
    public const string VENDOR_NAME = "Indicators test vendor";

    private readonly Dictionary<string, (List<HistoryItemBar> bars, List<HistoryItemLast> ticks)> data = new();

    public static VendorMetaData GetVendorMetaData() => new() { VendorName = VENDOR_NAME };

    /// <summary>Adds a symbol and the history it serves.</summary>
    public void AddSymbol(string id, double tickSize, IEnumerable<HistoryItemBar> bars, IEnumerable<HistoryItemLast> ticks)
    {
        lock (this.data)
            this.data[id] = (bars.ToList(), ticks.ToList());
        this.PushMessage(new MessageSymbol(id) { Name = id, TickSize = tickSize, HistoryType = HistoryType.Last });
    }

    public void PushLast(string symbolId, double price, double size, DateTime time, AggressorFlag flag)
        => this.PushMessage(new Last(symbolId, price, size, time) { AggressorFlag = flag });

    public override IList<IHistoryItem> LoadHistory(HistoryRequestParameters parameters)
    {
        (List<HistoryItemBar> bars, List<HistoryItemLast> ticks) entry;
        lock (this.data)
        {
            if (!this.data.TryGetValue(parameters.SymbolId ?? parameters.Symbol?.Id, out entry))
                return new List<IHistoryItem>();
        }

        long from = parameters.FromTime.Ticks;
        long to = parameters.ToTime == default ? DateTime.MaxValue.Ticks : parameters.ToTime.Ticks;
        IEnumerable<IHistoryItem> items = parameters.Aggregation is HistoryAggregationTick ? entry.ticks : entry.bars;
        return items.Where(i => i.TicksLeft >= from && i.TicksLeft < to).ToList();
    }
}
