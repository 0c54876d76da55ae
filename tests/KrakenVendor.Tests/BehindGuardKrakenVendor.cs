using KrakenAPI;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Utils;
using SubscriptionCounter = global::KrakenVendor.SubscriptionCounter;
using ITimestamped = global::KrakenVendor.Common.ITimestamped;

namespace KrakenVendor.Tests;

/// <summary>
/// The part's KrakenVendor behind its integrity guard. KrakenVendor's static constructor checks the Authenticode
/// signature of the core's and its own file and ends the process (Environment.Exit) when they are not signed, as in
/// this build; it runs as soon as the core lists the vendor's connection. This vendor does what KrakenVendor does after
/// the guard, through the part's own KrakenApiClient, reply models and converters and SubscriptionCounter: symbols from
/// the asset pairs, quotes, trades and books by polling once a second (each poll takes the rows in [previous poll,
/// this poll)), day bars from history, bars from OHLC and ticks from the trades.
/// </summary>
public sealed class BehindGuardKrakenVendor : Vendor
{
    public const string VENDOR_NAME = "Kraken (behind its guard)";

    private KrakenApiClient apiClient;
    private DayBarMessageFromHistoryCreator dayBarCreator;
    private readonly AggressorFlagCalculator aggressorFlagCalculator = new();
    private readonly Dictionary<string, SubscriptionCounter> subscriptions = new();
    private CancellationTokenSource cancellation;

    public static VendorMetaData GetVendorMetaData() => new()
    {
        VendorName = VENDOR_NAME,
        GetDefaultConnections = () => new List<ConnectionInfo> { CreateDefaultConnectionInfo(typeof(BehindGuardKrakenVendor).Assembly, VENDOR_NAME, VENDOR_NAME, string.Empty, groupName: null) }
    };

    public static Connection CreateConnection()
    {
        var info = GetVendorMetaData().GetDefaultConnections()[0];
        info.Name = $"{VENDOR_NAME} {Guid.NewGuid():N}";
        return Core.Instance.Connections.CreateConnection(info);
    }

    public override ConnectionResult Connect(ConnectRequestParameters parameters)
    {
        this.apiClient = new KrakenApiClient(100, 0);
        return ConnectionResult.CreateSuccess();
    }

    public override void OnConnected(CancellationToken token)
    {
        this.dayBarCreator = new DayBarMessageFromHistoryCreator { LoadHistory = this.LoadHistory, PushMessage = this.PushMessage };
        this.dayBarCreator.Initialize();
        this.cancellation = new CancellationTokenSource();
        var workerToken = this.cancellation.Token;
        Task.Factory.StartNew(() => this.Poll(workerToken), workerToken, TaskCreationOptions.LongRunning, TaskScheduler.Default);
    }

    public override void Disconnect()
    {
        this.cancellation?.Cancel();
        this.apiClient?.Dispose();
        this.dayBarCreator?.Dispose();
        this.aggressorFlagCalculator.Dispose();
    }

    public override IList<MessageAsset> GetAssets(CancellationToken token)
        => GetResult(this.apiClient.GetAssets(token), out var error) is { } assets
            ? assets.Select(a => new MessageAsset { Id = a.Key, Name = a.Key, MinimumChange = Math.Pow(10, -a.Value.Decimals), Description = a.Value.AlternativeName }).ToList()
            : throw new Exception(error);

    public override IList<MessageExchange> GetExchanges(CancellationToken token)
        => new List<MessageExchange> { new() { Id = "Kraken", ExchangeName = "Kraken" } };

    public override IList<MessageSymbol> GetSymbols(CancellationToken token)
    {
        var pairs = GetResult(this.apiClient.GetAssetPairs(token), out var error) ?? throw new Exception(error);
        var symbols = new List<MessageSymbol>();
        foreach (var (key, pair) in pairs.Where(p => !p.Key.EndsWith(".d")))
        {
            symbols.Add(new MessageSymbol(key)
            {
                Name = pair.AlternativeName,
                Description = $"{pair.AssetBase}-{pair.AssetQuote}",
                ExchangeId = "Kraken",
                SymbolType = SymbolType.Crypto,
                HistoryType = HistoryType.Last,
                ProductAssetId = pair.AssetBase,
                QuotingCurrencyAssetID = pair.AssetQuote,
                LotSize = pair.LotMultiplier,
                LotStep = Math.Pow(10.0, -pair.LotDecimals),
                MinLot = Math.Pow(10.0, -pair.LotDecimals),
                VariableTickList = new List<VariableTick> { new(Math.Pow(10.0, -pair.PairDecimals), 1) }
            });
            this.subscriptions.Add(key, new SubscriptionCounter());
        }
        if (symbols.FirstOrDefault(s => s.Name == "BTCUSD") is { } btcUsd)
        {
            symbols.Remove(btcUsd);
            symbols.Insert(0, btcUsd);
        }
        return symbols;
    }

    public override void SubscribeSymbol(SubscribeQuotesParameters parameters)
    {
        var counter = this.subscriptions[parameters.SymbolId];
        switch (parameters.SubscribeType)
        {
            case SubscribeQuoteType.Quote:
                counter.AddQuote();
                break;
            case SubscribeQuoteType.Last:
                counter.AddLast();
                break;
            case SubscribeQuoteType.Level2:
                counter.AddLevel2();
                counter.AddQuote();
                this.dayBarCreator.CreateDbFromHistory(parameters.SymbolId, HistoryType.Last);
                break;
        }
    }

    public override void UnSubscribeSymbol(SubscribeQuotesParameters parameters)
    {
        var counter = this.subscriptions[parameters.SymbolId];
        switch (parameters.SubscribeType)
        {
            case SubscribeQuoteType.Quote:
                counter.RemoveQuote();
                break;
            case SubscribeQuoteType.Last:
                counter.RemoveLast();
                break;
            case SubscribeQuoteType.Level2:
                counter.RemoveLevel2();
                counter.RemoveQuote();
                break;
        }
    }

    public override HistoryMetadata GetHistoryMetadata(CancellationToken token) => new()
    {
        AllowedAggregations = new[] { HistoryAggregationIds.Tick, HistoryAggregationIds.Time },
        AllowedPeriodsHistoryAggregationTime = new[] { Period.MIN1, Period.MIN5, Period.MIN15, Period.MIN30, Period.HOUR1, Period.HOUR4, Period.DAY1, Period.WEEK1, new Period(BasePeriod.Day, 15) },
        AllowedHistoryTypesHistoryAggregationTime = new[] { HistoryType.Last, HistoryType.BidAsk },
        AllowedHistoryTypesHistoryAggregationTick = new[] { HistoryType.Last }
    };

    public override IList<IHistoryItem> LoadHistory(HistoryRequestParameters request)
    {
        var items = new List<IHistoryItem>();
        switch (request.Aggregation)
        {
            case HistoryAggregationTick { HistoryType: HistoryType.Last }:
                if (GetResult(this.apiClient.GetTrades(request.SymbolId, null, request.CancellationToken), out _) is { } trades)
                    items.AddRange(trades.Data.Where(t => t.DateTime >= request.FromTime && t.DateTime <= request.ToTime)
                        .Select(t => new HistoryItemLast { TicksLeft = t.DateTime.Ticks, Price = (double)t.Price, Volume = (double)t.Volume }));
                break;
            case HistoryAggregationTime { HistoryType: HistoryType.Last } time:
                var interval = (int)(time.Period.Ticks / TimeSpan.TicksPerMinute);
                if (GetResult(this.apiClient.GetOhlc(request.SymbolId, interval, request.CancellationToken), out _) is { } ohlc)
                    foreach (var bar in ohlc.Data)
                    {
                        var barTime = DateTimeOffset.FromUnixTimeSeconds(bar.Timestamp).UtcDateTime;
                        if (barTime < request.FromTime || barTime > request.ToTime)
                            continue;
                        items.Add(new HistoryItemBar
                        {
                            TicksLeft = barTime.Ticks, Open = (double)bar.Open, High = (double)bar.High, Low = (double)bar.Low,
                            Close = (double)bar.Close, Volume = (double)bar.Volume, Ticks = bar.Count
                        });
                    }
                break;
        }
        return items;
    }

    /// <summary>Once a second: the bid/ask rows and trades of the subscribed pairs since the last poll, then their books.</summary>
    private void Poll(CancellationToken token)
    {
        while (!token.IsCancellationRequested)
        {
            foreach (var (pair, item) in this.subscriptions.ToArray())
            {
                try
                {
                    long now = new DateTimeOffset(Core.Instance.TimeUtils.DateTimeUtcNow).ToUnixTimeSeconds();
                    var updates = new List<ITimestamped>();
                    if (item.Quote > 0 && GetResult(this.apiClient.GetTickers(pair, null, token), out _) is { } tickers)
                    {
                        if (item.LastQuoteTimestamp != 0)
                            updates.AddRange(tickers.Data.Where(t => t.Timestamp < now && t.Timestamp >= item.LastQuoteTimestamp));
                        else
                            this.PushMessage(new DayBar(pair, DateTimeOffset.FromUnixTimeSeconds((long)tickers.Data.Last().Timestamp).UtcDateTime) { Bid = (double)tickers.Data.Last().Bid, Ask = (double)tickers.Data.Last().Ask });
                        item.LastQuoteTimestamp = now;
                    }
                    if (item.Last > 0 && GetResult(this.apiClient.GetTrades(pair, null, token), out _) is { } trades)
                    {
                        if (item.LastTradeTimestamp != 0)
                            updates.AddRange(trades.Data.Where(t => t.Timestamp < now && t.Timestamp >= item.LastTradeTimestamp));
                        item.LastTradeTimestamp = now;
                    }
                    foreach (var update in updates.OrderBy(u => u.Timestamp))
                    {
                        if (update is KrakenRestApi.SpreadEntry spread)
                        {
                            var quote = new Quote(pair, (double)spread.Bid, 0, (double)spread.Ask, 0, DateTimeOffset.FromUnixTimeSeconds((long)spread.Timestamp).UtcDateTime);
                            this.aggressorFlagCalculator.CollectBidAsk(quote);
                            if (item.Quote - item.Last > 0)
                                this.PushMessage(quote);
                        }
                        else if (update is KrakenTrade trade)
                        {
                            var last = new Last(pair, (double)trade.Price, (double)trade.Volume, trade.DateTime);
                            last.AggressorFlag = this.aggressorFlagCalculator.CalculateAggressorFlag(last);
                            this.PushMessage(last);
                            if (this.dayBarCreator?.ProcessLast(last) is { } dayBar)
                                this.PushMessage(dayBar);
                        }
                    }
                    if (item.Level2 != 0 && GetResult(this.apiClient.GetOrderBook(pair, null, token), out _) is { } book)
                    {
                        var time = DateTimeOffset.FromUnixTimeSeconds(Math.Max(book.Data.Bids.Max(x => x.Timestamp), book.Data.Asks.Max(x => x.Timestamp))).UtcDateTime;
                        this.PushMessage(new DOMQuote(pair, time)
                        {
                            Bids = book.Data.Bids.Select(x => new Level2Quote(QuotePriceType.Bid, pair, $"Price: {x.Price}", (double)x.Price, (double)x.Volume, time)).ToList(),
                            Asks = book.Data.Asks.Select(x => new Level2Quote(QuotePriceType.Ask, pair, $"Price: {x.Price}", (double)x.Price, (double)x.Volume, time)).ToList()
                        });
                    }
                }
                catch (Exception e)
                {
                    Core.Instance.Loggers.Log(e, null, LoggingLevel.Trace, null);
                }
            }
            try
            {
                Task.Delay(TimeSpan.FromSeconds(1), token).Wait(token);
            }
            catch (OperationCanceledException)
            {
                return;
            }
        }
    }

    private static T GetResult<T>(KrakenRestApi.ApiResponse<T> response, out string error)
    {
        error = null;
        if (response.Errors is { Length: > 0 })
        {
            error = string.Join(", ", response.Errors);
            return default;
        }
        if (response.Result == null)
            error = "Empty result";
        return response.Result;
    }
}
