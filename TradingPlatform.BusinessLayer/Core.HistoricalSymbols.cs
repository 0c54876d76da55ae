using TradingPlatform.BusinessLayer.History.Storage;
using TradingPlatform.BusinessLayer.Utils;

namespace TradingPlatform.BusinessLayer;

public sealed partial class Core
{
    /// <summary>Removes the historical symbol's stored history of the aggregation within the interval.</summary>
    public void RemoveHistory(HistoricalSymbol symbol, HistoryAggregation aggregation, Interval<DateTime> interval)
    {
        if (symbol == null)
            return;
        symbol.HistoryStorage.Delete(new HistoryDescription(symbol.Id, aggregation), interval);
    }
}
