using TradingPlatform.BusinessLayer.Integration;

namespace TradingPlatform.BusinessLayer;

/// <summary>
/// The trades history of a connection as the trades panel loads it: from the vendor, kept in a cache where the vendor
/// allows its trades to be kept locally (TradesHistoryMetadata.AllowLocalStorage). A later request inside the cached
/// period is answered from the cache, one that runs past its end loads only the missing tail; ForceReload (or a request
/// starting outside the cached period, or a new vendor after a reconnect) loads the whole period again.
/// </summary>
public partial class Connection
{
    private readonly object tradesCacheLocker = new();
    private TradesCache tradesCache;

    /// <summary>How the connection's vendor serves the trade history.</summary>
    public TradesHistoryMetadata TradesHistoryMetadata => this.Vendor?.GetTradesMetadata() ?? new TradesHistoryMetadata();

    /// <summary>The trades of the requested period (From..To, both included), oldest first.</summary>
    public IList<Trade> GetTradesHistory(TradesHistoryRequestParameters parameters)
    {
        var vendor = this.Vendor;
        if (vendor == null)
            return new List<Trade>();
        // a subset of symbols, or a vendor whose trades may not be kept: straight from the vendor
        if (parameters.SymbolIds != null || !this.TradesHistoryMetadata.AllowLocalStorage)
            return this.GetTrades(parameters);

        lock (this.tradesCacheLocker)
        {
            var cache = this.tradesCache;
            if (parameters.ForceReload || cache == null || cache.Vendor != vendor || parameters.From < cache.From || parameters.From > cache.To)
            {
                var loaded = this.LoadTrades(parameters, parameters.From, parameters.To);
                if (parameters.CancellationToken.IsCancellationRequested)
                    return loaded;
                cache = new TradesCache(vendor, parameters.From, parameters.To);
                cache.Add(loaded);
            }
            else if (parameters.To > cache.To)
            {
                var tail = this.LoadTrades(parameters, cache.To, parameters.To);
                if (parameters.CancellationToken.IsCancellationRequested)
                    return tail;
                cache.Add(tail);
                cache.To = parameters.To;
            }
            this.tradesCache = cache;
            return cache.Trades.Where(t => t.DateTime >= parameters.From && t.DateTime <= parameters.To).OrderBy(t => t.DateTime).ToList();
        }
    }

    private IList<Trade> LoadTrades(TradesHistoryRequestParameters parameters, DateTime from, DateTime to) => this.GetTrades(new TradesHistoryRequestParameters
    {
        From = from,
        To = to,
        CancellationToken = parameters.CancellationToken,
        Progress = parameters.Progress,
        ForceReload = parameters.ForceReload,
    });

    /// <summary>The trades loaded for a period, by trade id (a trade without id is kept as it came).</summary>
    private sealed class TradesCache
    {
        private readonly Dictionary<string, Trade> byId = new();
        private readonly List<Trade> withoutId = new();

        public TradesCache(Vendor vendor, DateTime from, DateTime to)
        {
            this.Vendor = vendor;
            this.From = from;
            this.To = to;
        }

        public Vendor Vendor { get; }
        public DateTime From { get; }
        public DateTime To { get; set; }

        public IEnumerable<Trade> Trades => this.byId.Values.Concat(this.withoutId);

        public void Add(IEnumerable<Trade> trades)
        {
            foreach (var trade in trades)
            {
                if (trade.Id == null)
                    this.withoutId.Add(trade);
                else
                    this.byId[trade.Id] = trade;
            }
        }
    }
}
