namespace 낗;

using System.Collections.Concurrent;
using BinanceAPI.Clients.Abstractions;
using BinanceAPI.Clients.Models.ApiLimits;
using BinanceAPI.Models.MarketData;
using BinanceVendor.Infrastructure;
using StreamConnectionManager;
using StreamConnectionManager.Abstractions;
using StreamConnectionManager.Models;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Utils;
using HistoryGateway.Client.Models;

/// <summary>
/// Base of the market data sub-vendors (SpotMarketDataVendor, FuturesMarketDataVendor futures, MarginMarketDataVendor): on connect it
/// loads the exchange info into the context's cache and joins the market stream manager; it gives the symbols,
/// assets, exchanges and symbol types of the cache, subscribes and unsubscribes the streams its subclasses name for
/// a symbol, turns stream messages into the platform's messages and loads history bars from the candles. It connects
/// 064's external history source (the older base's way, BinanceMarketDataVendorBase): ticks older than its native
/// period and volume analysis come from the program's history service, newer ticks from the exchange.
/// </summary>
internal abstract class MarketDataVendorBase : BinanceVendorBase, ISymbolVendor, IQuoteVendor, IHistoryVendor, IVolumeAnalysisVendor, IStreamListener
{
    /// <summary>The exchange gives at most this many candles a request.</summary>
    private const int CandlesPerRequest = 1000;

    private readonly ConcurrentDictionary<string, BinanceOrderBookProvider> orderBooks = new();

    protected MarketDataVendorBase(StreamConnectionManagerConfig config)
        : base(config)
    {
    }

    public IBinanceMarketDataClient ApiClient { get; set; }

    public TradingPlatform.DataLayer.ExternalMarketDataVendor.ExternalMarketDataVendor ExternalMarketDataVendor { get; set; }

    /// <summary>Which of the exchange's symbols the connection offers (all when not set).</summary>
    public Func<BinanceSymbol, bool> SymbolFiltrationPredicate { get; set; }

    /// <summary>Makes the order book keeper of a symbol subscribed for level2.</summary>
    public Func<BinanceOrderBookProvider> OrderBookProcessorFactory { get; set; }

    public override ConnectionResult Connect(ConnectRequestParameters parameters)
    {
        var token = parameters.CancellationToken;
        var exchangeInfo = 낙.BinanceResponseExtensions.GetResult(this.ApiClient.GetExchangeInfoAsync(BinanceRequestPriority.High, token), out var error);
        if (error != null)
            return ConnectionResult.CreateFail(error.ToString(), null);
        if (token.IsCancellationRequested)
            return ConnectionResult.CreateCancelled(null);
        if (exchangeInfo?.Symbols == null)
            return ConnectionResult.CreateFail(a.co.냹(), null);

        this.Context.Cache.ExchangeInfo = exchangeInfo;
        if (this.ExternalMarketDataVendor != null)
        {
            var quoteQPDMask = QClientProvidedData.Quote | QClientProvidedData.Level2 | QClientProvidedData.DayBar | QClientProvidedData.VolumeAnalysis;
            // Realtime trades are taken from the external vendor only when the settings select it.
            if (this.Context.Settings.RealtimeTradesSource == 낙.RealtimeTradesSource.낒냰낻)
                quoteQPDMask |= QClientProvidedData.Last;
            // A failure of the external vendor does not fail the connection; it is only reported.
            var cr = this.ExternalMarketDataVendor.Connect(parameters, external => external.FeedName == this.Context.Settings.FeedName, quoteQPDMask);
            if (cr.State != ConnectionState.Connected)
                this.PushMessage(MessageDealTicket.CreateRefuseDealTicket(cr.Message));
            this.ExternalMarketDataVendor.NewMessage += this.OnExternalVendorMessage;
        }

        // The part's stream base joins the connection's stream manager.
        return base.Connect(parameters);
    }

    public override void Disconnect()
    {
        foreach (var processor in this.orderBooks.Values)
            processor.Dispose();
        this.orderBooks.Clear();
        if (this.ExternalMarketDataVendor != null)
            this.ExternalMarketDataVendor.NewMessage -= this.OnExternalVendorMessage;
        this.ExternalMarketDataVendor?.Disconnect();

        base.Disconnect();
    }

    public override IList<MessageSymbol> GetSymbols(CancellationToken token)
        => this.Context.Cache.Symbols.Values
            .Where(symbol => this.SymbolFiltrationPredicate?.Invoke(symbol) ?? true)
            .Select(this.Factory.낭)
            .ToList();

    public override IList<MessageAsset> GetAssets(CancellationToken token)
        => this.Context.Cache.Assets.Values.Select(this.Factory.낿).ToList();

    public override IList<MessageExchange> GetExchanges(CancellationToken token)
        => new List<MessageExchange> { new(낙.VendorFactory.ExchangeId) { ExchangeName = 낙.VendorFactory.ExchangeId } };

    public override MessageSymbolTypes GetSymbolTypes(CancellationToken token) => new()
    {
        SymbolTypes = this.Context.Cache.Symbols.Values.Select(this.Factory.낿).Distinct().ToList(),
    };

    public virtual IList<MessageSymbolGroup> GetSymbolGroups(CancellationToken token) => new List<MessageSymbolGroup>();

    public override IList<MessageRule> GetRules(CancellationToken token) => new List<MessageRule>();

    /// <summary>Subscribes the symbol's streams of the given kinds ("symbol@kind", the symbol in lower case).</summary>
    private protected void SubscribeSymbolStreams(string symbolId, string[] streams)
        => this.Subscribe(this.ToStreams(symbolId, streams), null);

    private protected void UnsubscribeSymbolStreams(string symbolId, string[] streams)
        => this.Unsubscribe(this.ToStreams(symbolId, streams), null);

    /// <summary>Starts keeping the symbol's order book (level2): the snapshot with the first diff, its messages pushed.</summary>
    private protected void StartOrderBook(string symbolId)
    {
        var processor = this.OrderBookProcessorFactory?.Invoke();
        if (processor == null)
            return;

        processor.OnMessage += (_, message) => this.PushMessage(message);
        if (this.orderBooks.TryRemove(symbolId, out var former))
            former.Dispose();
        this.orderBooks[symbolId] = processor;
    }

    private protected void StopOrderBook(string symbolId)
    {
        if (this.orderBooks.TryRemove(symbolId, out var processor))
            processor.Dispose();
    }

    /// <summary>Futures: a message of the connection's symbols the trading side pushes (symbol info after leverage changes).</summary>
    internal void Push(Message message) => this.PushMessage(message);

    public override void OnMessage(StreamMetadata stream, object message)
    {
        switch (message)
        {
            case BinanceTicker ticker:
                this.OnTicker(ticker);
                break;
            case BinanceTrade trade:
                this.Context.Cache.LastTrade[trade.Symbol] = trade;
                var last = this.Factory.낿(trade);
                // Kept for the tick history's newest part (a storage exists while the symbol's trades are subscribed).
                if (this.Context.Cache.LastStorages.TryGetValue(last.SymbolId, out var storage))
                    storage.Put(last);
                this.PushMessage(last);
                break;
            case BinanceOrderBookTicker bookTicker:
                this.PushMessage(this.Factory.낿(bookTicker, Core.Instance.TimeUtils.DateTimeUtcNow));
                break;
            case BinanceDiffDepth depth when this.orderBooks.TryGetValue(depth.Symbol, out var processor):
                processor.ProcessDiffDepth(depth);
                break;
        }
    }

    /// <summary>A ticker update: kept as the symbol's last ticker and pushed as its day bar.</summary>
    private protected virtual void OnTicker(BinanceTicker ticker)
    {
        this.Context.Cache.Tickers[ticker.Symbol] = ticker;
        this.PushMessage(this.Factory.낿(ticker, false));
    }

    public override HistoryMetadata GetHistoryMetadata(CancellationToken cancellation) => new()
    {
        AllowedAggregations = new[] { HistoryAggregationIds.Time, HistoryAggregationIds.Tick },
        AllowedPeriodsHistoryAggregationTime = new[]
        {
            Period.MIN1, Period.MIN5, Period.MIN15, Period.MIN30, Period.HOUR1, Period.HOUR4, Period.DAY1, Period.WEEK1,
        },
        AllowedHistoryTypesHistoryAggregationTime = new[] { HistoryType.Last },
        AllowedHistoryTypesHistoryAggregationTick = new[] { HistoryType.Last },
        DownloadingStep = TimeSpan.FromDays(1),
        DownloadingStep_Tick = TimeSpan.FromHours(1),
    };

    public override IList<IHistoryItem> LoadHistory(HistoryRequestParameters requestParameters)
    {
        if (requestParameters.Aggregation is HistoryAggregationTick)
            return this.ExternalMarketDataVendor != null ? this.ExternalMarketDataVendor.LoadHistory(requestParameters, this.LoadTickHistory) : this.LoadTickHistory(requestParameters);

        var items = new List<IHistoryItem>();
        var interval = requestParameters.Aggregation is HistoryAggregationTime time ? ToInterval(time.Period) : null;
        if (interval == null)
            return items;

        this.LoadBars(items, requestParameters.FromTime, requestParameters.ToTime, requestParameters, interval, requestParameters.CancellationToken);
        return items;
    }

    /// <summary>
    /// Loads the candles of the range page by page (each page starts after the last bar received) and adds them as
    /// bars, oldest first. A failed page ends the load with what was received.
    /// </summary>
    protected virtual void LoadBars(List<IHistoryItem> historyItems, DateTime historyFrom, DateTime historyTo, HistoryRequestParameters requestParameters,
        string aggregation, CancellationToken cancellationToken)
    {
        var start = historyFrom.ToUnixMilliseconds();
        var end = historyTo.ToUnixMilliseconds();
        while (start <= end && !cancellationToken.IsCancellationRequested)
        {
            var bars = 낙.BinanceResponseExtensions.GetResult(this.ApiClient.GetCandlestickDataAsync(requestParameters.SymbolId, aggregation, start, end, BinanceRequestPriority.Medium, cancellationToken), out var error);
            if (error != null)
                this.PushMessage(MessageDealTicket.CreateRefuseDealTicket(error.ToString()));
            if (bars == null || bars.Length == 0)
                break;

            historyItems.AddRange(bars.Select(this.Factory.낿));

            if (bars.Length < CandlesPerRequest)
                break;
            start = bars[^1].OpenTime + 1;
        }
    }

    /// <summary>
    /// The exchange's ticks of the request (its aggregated trades, 1000 a page), then the symbol's stored realtime
    /// trades after them; a storage covering the whole request answers alone.
    /// </summary>
    private IList<IHistoryItem> LoadTickHistory(HistoryRequestParameters requestParameters)
    {
        var result = new List<IHistoryItem>();
        var items = Array.Empty<Last>();
        var interval = Interval<DateTime>.Default;
        if (this.Context.Cache.LastStorages.TryGetValue(requestParameters.SymbolId, out var storage) && storage.TryGet(requestParameters.Interval, ref items, ref interval))
        {
            if (interval == Interval<DateTime>.Default)
                return items.Select(p => new HistoryItemLast(p)).ToList<IHistoryItem>();
            requestParameters.Interval = interval;
        }

        var (start, end, token) = (requestParameters.FromTime, requestParameters.ToTime, requestParameters.CancellationToken);
        var s = start.ToUnixMilliseconds();
        var e = end.ToUnixMilliseconds();
        var maxTradeId = 0L;
        while (s < e)
        {
            var response = 낙.BinanceResponseExtensions.GetResult(this.ApiClient.GetAggregatedTradesHistoryAsync(new()
            {
                Symbol = requestParameters.SymbolId, StartTime = s, Limit = 1000,
            }, BinanceRequestPriority.Medium, token), out var error);
            if (error != null)
            {
                this.PushMessage(MessageDealTicket.CreateRefuseDealTicket(error.ToString()));
                break;
            }
            if (response?.LastOrDefault() is not { } l)
                break;
            // Paging resumes 1 ms after the last returned trade; trades past the requested end are cut off.
            s = l.Time + 1;
            foreach (var r in response)
            {
                if (r.Time > e)
                    break;
                maxTradeId = r.Id;
                result.Add(this.Factory.CreateHistoryItem(r, result.LastOrDefault()));
            }
        }

        // Stored realtime trades are appended after the REST history, those the history already holds skipped.
        foreach (var m in items)
        {
            if (maxTradeId != 0L && long.TryParse(m.TradeId, out var id) && id <= maxTradeId)
                continue;
            maxTradeId = 0L;
            var lastHistoryItem = new HistoryItemLast(m);
            if (result.LastOrDefault() is { } last && last.TicksLeft >= lastHistoryItem.TicksLeft)
                lastHistoryItem.TicksLeft = last.TicksLeft + 1;
            result.Add(lastHistoryItem);
        }
        return result;
    }

    public override VolumeAnalysisMetadata GetVolumeAnalysisMetadata() => this.ExternalMarketDataVendor?.GetVolumeAnalysisMetadata() ?? base.GetVolumeAnalysisMetadata();

    public override VendorVolumeAnalysisByPeriodResponse LoadVolumeAnalysis(VolumeAnalysisByPeriodRequestParameters requestParameters) => this.ExternalMarketDataVendor?.LoadVolumeAnalysis(requestParameters);

    /// <summary>A trade of the external vendor (when it is the realtime trades source): stored and pushed as the exchange's.</summary>
    private void OnExternalVendorMessage(object sender, VendorEventArgs args)
    {
        if (args.Message is Last last)
        {
            if (this.Context.Cache.LastStorages.TryGetValue(last.SymbolId, out var storage))
                storage.Put(last);
            this.PushMessage(last);
        }
    }

    /// <summary>The exchange's name of a candle interval ("1m", "4h", "1d", "1w", "1M"); null for one it has not.</summary>
    private static string ToInterval(Period period)
    {
        var unit = period.BasePeriod switch
        {
            BasePeriod.Minute => "m",
            BasePeriod.Hour => "h",
            BasePeriod.Day => "d",
            BasePeriod.Week => "w",
            BasePeriod.Month => "M",
            _ => null,
        };
        return unit == null ? null : period.PeriodMultiplier + unit;
    }

    private StreamMetadata[] ToStreams(string symbolId, string[] streams)
        => streams.Select(stream => new StreamMetadata { Name = symbolId.ToLowerInvariant() + "@" + stream, Topic = stream }).ToArray();
}
