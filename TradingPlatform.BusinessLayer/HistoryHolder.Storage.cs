using TradingPlatform.BusinessLayer.History.Storage;
using TradingPlatform.BusinessLayer.Utils;

namespace TradingPlatform.BusinessLayer;

public partial class HistoryHolder
{
    /// <summary>History loaded in full (its loading got to 100 percent).</summary>
    public HistoryHolder(IList<IHistoryItem> history, HistoryRequestParameters requestParameters)
        : this(history, requestParameters, 100)
    {
    }

    /// <summary>The items as a storage interval: the request's symbol, aggregation and time range.</summary>
    public HistoryInterval ToHistoryInterval() => new()
    {
        Description = new HistoryDescription(this.RequestParameters.SymbolId ?? this.RequestParameters.Symbol?.Id, this.RequestParameters.Aggregation),
        Interval = new Interval<DateTime>(this.RequestParameters.FromTime, this.RequestParameters.ToTime),
        History = this.History?.ToList() ?? new List<IHistoryItem>()
    };
}
