/*
 * Connects a market-data vendor to the platform and serves its symbols, assets, history and live
 * data. Connecting fetches symbols from the client, keeps the online ones in two dictionaries,
 * then runs an overridable check and a final client step. Once the client is authenticated, a
 * five-second timer calls an overridable hook. History requests go either to a windowed bar loader
 * or to a trade-tick loader. Callbacks registered with the client in the constructor turn trades,
 * quotes and ticker data into platform messages through PushMessage, and the abstract base at the
 * end supplies Connect and the trade and order history defaults.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Utils;
using a;
using 낰;
using HuobiGlobalFullVendor.API;

namespace 낣;

internal abstract class MarketVendorBase<T> : 낣냋 where T : 낣낙
{
    /// <summary>
    /// Every network call in this class goes through this client, including symbol loading,
    /// history, subscriptions and the connect and disconnect steps.
    /// </summary>
    private readonly HuobiAccountConnectionBase<T> client;
    /// <summary>
    /// Keyed by UniqueSymbolId and filled only with online symbols while connecting. Every platform
    /// lookup by SymbolId resolves through this map, so an unknown id gets an empty result or is
    /// ignored.
    /// </summary>
    protected readonly IDictionary<string, T> 냻너;
    /// <summary>
    /// Holds the same symbol objects as the map above, keyed by HuobiSymbolId instead.
    /// </summary>
    protected readonly IDictionary<string, T> 냻난;
    /// <summary>
    /// Created stopped. OnConnected starts it and Disconnect stops it again without disposing it,
    /// so it can be restarted on a later connect.
    /// </summary>
    private readonly Timer timer;

    protected readonly CrossRateCache 냻넎;

    /// <summary>
    /// Subclasses load bars here. LoadHistory passes a period that NormalizePeriod has already
    /// mapped into AllowedPeriods.
    /// </summary>
    protected abstract IList<IHistoryItem> 낿(
        T t,
        Period period,
        HistoryType ht,
        DateTime st,
        DateTime et,
        CancellationToken ct
    );

    protected abstract MessageSymbol 낿(T t);

    protected abstract MessageAsset 낒(T t);

    protected abstract MessageAsset 낭(T t);

    /// <summary>
    /// A new dictionary is built on each access. Both NormalizePeriod and the period conversion
    /// read it, so an override changes which periods are passed through and which can be converted.
    /// </summary>
    protected virtual IDictionary<Period, HuobiGlobalPeriod> AllowedPeriods =>
        new Dictionary<Period, HuobiGlobalPeriod>
        {
            [Period.TICK1] = HuobiGlobalPeriod.Tick1,
            [Period.MIN1] = HuobiGlobalPeriod.Min1,
            [Period.MIN5] = HuobiGlobalPeriod.Min5,
            [Period.MIN15] = HuobiGlobalPeriod.Min15,
            [Period.MIN30] = HuobiGlobalPeriod.Min30,
            [Period.HOUR1] = HuobiGlobalPeriod.Hour1,
            [Period.HOUR4] = HuobiGlobalPeriod.Hour4,
            [Period.DAY1] = HuobiGlobalPeriod.Day1,
            [Period.WEEK1] = HuobiGlobalPeriod.Week1,
            [Period.MONTH1] = HuobiGlobalPeriod.Month1,
        };

    internal override bool IsConnected => client.IsConnected;

    internal TimeSpan RoundTripTime => client.RestRoundTripTime;

    /// <summary>
    /// The four registrations bind the three HandleUpdate overloads, chosen by delegate type, and
    /// Log. The timer is given infinite due time and period, so it cannot fire before OnConnected.
    /// </summary>
    public MarketVendorBase(HuobiAccountConnectionBase<T> client)
    {
        this.client = client;
        this.client.낿(new 낰낥<T>(HandleUpdate));
        this.client.낿(new 낰낼<T>(HandleUpdate));
        this.client.낿(new Action<string, bool>(Log));
        this.client.낿(new 낰냥<T>(HandleUpdate));

        냻너 = new Dictionary<string, T>();
        냻난 = new Dictionary<string, T>();
        timer = new Timer(OnTimer, null, Timeout.InfiniteTimeSpan, Timeout.InfiniteTimeSpan);
        냻넎 = new CrossRateCache();
    }

    /// <summary>
    /// The steps run in a fixed order: load symbols, check for cancellation, index the symbols, run
    /// the subclass check, check for cancellation again, then the final client step. An error
    /// message from the symbol load ends the connect as a failure before anything is indexed.
    /// </summary>
    public override ConnectionResult 낿(
        ConnectRequestParameters t,
        CancellationTokenSource cts
    )
    {
        CancellationToken cancellationToken = t.CancellationToken;
        T[] array = client.낿(cancellationToken, out var errorMessage);
        if (!string.IsNullOrEmpty(errorMessage))
        {
            return ConnectionResult.CreateFail(errorMessage, null);
        }

        // The request token and the supplied source are checked separately because either one can
        // cancel the connect.
        if (cancellationToken.IsCancellationRequested)
        {
            return ConnectionResult.CreateCancelled(az.냨());
        }

        if (cts.IsCancellationRequested)
        {
            return ConnectionResult.CreateCancelled(az.냨());
        }

        T[] array2 = array;
        ConnectionResult result;
        // Entries are written by key and never cleared. On a reconnect, symbols with the same keys
        // are overwritten, while symbols that have gone offline keep their old entries.
        foreach (T val in array2)
        {
            if (val.IsOnline)
            {
                냻너[val.UniqueSymbolId] = val;
                냻난[val.HuobiSymbolId] = val;
            }
        }

        // Subclass hook. Any result that is cancelled or not Connected is returned as is, and the
        // final client step is skipped.
        result = 낿(cancellationToken);
        if (result.Cancelled || result.State != ConnectionState.Connected)
        {
            return result;
        }

        if (cancellationToken.IsCancellationRequested)
        {
            return ConnectionResult.CreateCancelled(az.냨());
        }

        if (cts.IsCancellationRequested)
        {
            return ConnectionResult.CreateCancelled(az.냨());
        }

        // The outcome depends only on this last client call. When it fails, its error message
        // becomes the failure text.
        return client.낭(cancellationToken, out errorMessage) ? ConnectionResult.CreateSuccess(az.냨(), null) : ConnectionResult.CreateFail(errorMessage, null);
    }

    internal override async System.Threading.Tasks.Task<ConnectionResult> 낒(
        ConnectRequestParameters t,
        System.Threading.CancellationTokenSource cts
    )
    {
        // Runs the synchronous connect on a thread-pool task so the caller can await it.
        return await System.Threading.Tasks.Task.Factory.StartNew(() => 낿(t, cts));
    }

    public override void OnConnected(CancellationToken token)
    {
        if (client.IsAuthenticated)
        {
            client.낿(token);
            // A zero due time makes the first tick run immediately, and later ticks follow every
            // five seconds. If the client is not authenticated, the timer stays stopped.
            timer.Change(TimeSpan.Zero, TimeSpan.FromSeconds(5.0));
        }

        base.OnConnected(token);
    }

    public override PingResult Ping()
    {
        return new PingResult
        {
            RoundTripTime = RoundTripTime,
            State = IsConnected ? PingEnum.Connected : PingEnum.Disconnected,
        };
    }

    public override void Disconnect()
    {
        client.낒();
        timer?.Change(Timeout.InfiniteTimeSpan, Timeout.InfiniteTimeSpan);
        base.Disconnect();
    }

    public override IList<MessageSymbol> GetSymbols(CancellationToken token)
    {
        List<MessageSymbol> list = new List<MessageSymbol>();
        foreach (T current in 냻너.Values)
        {
            list.Add(낿(current));
        }

        return list;
    }

    /// <summary>
    /// Each symbol adds two assets. Using Id as the dictionary key removes duplicates, so two
    /// symbols that share an asset produce one entry, and the last one written wins.
    /// </summary>
    public override IList<MessageAsset> GetAssets(CancellationToken token)
    {
        Dictionary<string, MessageAsset> dictionary = new Dictionary<string, MessageAsset>();
        foreach (T current in 냻너.Values)
        {
            MessageAsset messageAsset = 낒(current);
            dictionary[messageAsset.Id] = messageAsset;
            MessageAsset messageAsset2 = 낭(current);
            dictionary[messageAsset2.Id] = messageAsset2;
        }

        return dictionary.Values.ToList();
    }

    /// <summary>
    /// A symbol that is not in the unique-id map gets an empty list. Tick aggregation goes to the
    /// trade loader, time aggregation goes to the bar loader with a normalized period, and any
    /// other aggregation gets an empty list.
    /// </summary>
    public override IList<IHistoryItem> LoadHistory(HistoryRequestParameters requestParameters)
    {
        if (!냻너.TryGetValue(requestParameters.SymbolId, out var value))
        {
            return new List<IHistoryItem>();
        }

        HistoryAggregation aggregation = requestParameters.Aggregation;
        if (!(aggregation is HistoryAggregationTick))
        {
            if (aggregation is HistoryAggregationTime historyAggregationTime)
            {
                return 낿(
                    value,
                    NormalizePeriod(historyAggregationTime.Period),
                    historyAggregationTime.HistoryType,
                    requestParameters.FromTime,
                    requestParameters.ToTime,
                    requestParameters.CancellationToken
                );
            }

            return new List<IHistoryItem>();
        }

        return 낿(requestParameters.Symbol, value, requestParameters.FromTime, requestParameters.ToTime, requestParameters.CancellationToken);
    }

    /// <summary>
    /// Splits [st, et] into windows of intervalLength periods, requesting each window in turn. For
    /// example, with MIN1, an intervalLength of 300, st at 00:00 and et at 12:00, the windows are
    /// 00:00–05:00, 05:01–10:01 and 10:02–12:00. If st is not before et, no request is made.
    /// </summary>
    protected IList<IHistoryItem> 낿(
        T t,
        Period period,
        HistoryType ht,
        DateTime st,
        DateTime et,
        int intervalLength,
        CancellationToken ct
    )
    {
        List<IHistoryItem> list = new List<IHistoryItem>();
        if (ct.IsCancellationRequested)
        {
            return list;
        }

        DateTime dateTime = st;
        while (et > dateTime)
        {
            if (ct.IsCancellationRequested)
            {
                break;
            }

            // Each window end is measured from the current start and capped at et, so the last
            // window is usually shorter.
            dateTime = st.AddTicks(period.Ticks * intervalLength);
            if (dateTime.Ticks > et.Ticks)
            {
                dateTime = et;
            }

            // The period conversion throws ArgumentException for a period missing from
            // AllowedPeriods.
            HuobiKline[] obj = client.낿(t, 낒(period), ht, st, dateTime, ct, out var errorMessage);
            if (!string.IsNullOrEmpty(errorMessage))
            {
                // On a client error, a refuse ticket is pushed and the bars gathered so far are
                // returned. Later windows are not requested.
                PushMessage(MessageDealTicket.CreateRefuseDealTicket(errorMessage));
                return list;
            }

            if (obj != null)
            {
                foreach (HuobiKline bar in obj)
                {
                    DateTime time = bar.Time;
                    // Bars the client returns outside the current window are dropped.
                    if (time.Ticks >= st.Ticks && time.Ticks <= dateTime.Ticks)
                    {
                        list.Add(낿(bar));
                    }
                }
            }

            // The next window starts one period after this window's end, so the bar at the
            // boundary is not requested twice.
            st = dateTime.AddTicks(period.Ticks);
        }

        return list;
    }

    /// <summary>
    /// Fetches trades in a single client call that receives neither st nor et, so the time range is
    /// applied only afterwards, on the client side.
    /// </summary>
    protected IList<IHistoryItem> 낿(
        Symbol s,
        T t,
        DateTime st,
        DateTime et,
        CancellationToken ct
    )
    {
        List<IHistoryItem> list = new List<IHistoryItem>();
        낣냡[] obj = client.낿(t, ct, out var errorMessage);
        if (!string.IsNullOrEmpty(errorMessage))
        {
            PushMessage(MessageDealTicket.CreateRefuseDealTicket(errorMessage));
            return list;
        }

        // The trades are sorted newest first by TimeStamp, and the loop below walks the list from
        // the end, so items are added oldest first.
        List<HuobiTradeTick> list2 = obj.Where(x => x.Trades != null).SelectMany(x => x.Trades).OrderByDescending(x => x.TimeStamp)
            .ToList();
        long num = 0L;
        for (int num2 = list2.Count - 1; num2 >= 0; num2--)
        {
            HuobiTradeTick trade = list2[num2];
            long num3 = trade.Time.Ticks;
            // Trades before st are skipped. The first trade after et ends the loop, because every
            // later index is newer.
            if (num3 >= st.Ticks)
            {
                if (num3 > et.Ticks)
                {
                    break;
                }

                // Keeps TicksLeft strictly increasing. For example, two trades both at tick 100
                // are stored as 100 and 101, and a third trade at 101 would become 102.
                if (num != 0 && num >= num3)
                {
                    num3 = num + 1;
                }

                // Quantity is used when it is present, and Amount otherwise.
                double num4 = trade.Quantity ?? trade.Amount;
                list.Add(new HistoryItemLast
                {
                    Price = trade.Price,
                    TicksLeft = num3,
                    AggressorFlag = HuobiConverter.낿(trade.Side),
                    Volume = num4,
                    QuoteAssetVolume = ((s.SymbolType == SymbolType.Crypto) ? (trade.Price * num4) : double.NaN),
                });
                num = num3;
            }
        }

        return list;
    }

    /// <summary>
    /// Each of the three subscribe types goes to its own client call. Other types and unknown
    /// symbols are ignored. UnSubscribeSymbol below mirrors this mapping.
    /// </summary>
    public override void SubscribeSymbol(SubscribeQuotesParameters parameters)
    {
        if (!냻너.TryGetValue(parameters.SymbolId, out var value))
        {
            return;
        }

        switch (parameters.SubscribeType)
        {
            default:
                return;
            case SubscribeQuoteType.Quote:
                client.낭(value);
                break;
            case SubscribeQuoteType.Level2:
                client.냶(value);
                break;
            case SubscribeQuoteType.Last:
                client.낿(value);
                break;
        }
    }

    public override void UnSubscribeSymbol(SubscribeQuotesParameters parameters)
    {
        if (!냻너.TryGetValue(parameters.SymbolId, out var value))
        {
            return;
        }

        switch (parameters.SubscribeType)
        {
            default:
                return;
            case SubscribeQuoteType.Quote:
                client.넌(value);
                break;
            case SubscribeQuoteType.Level2:
                client.냎(value);
                break;
            case SubscribeQuoteType.Last:
                client.낒(value);
                break;
        }
    }

    /// <summary>
    /// The name is the uppercased name when one is given, and the uppercased id otherwise. The
    /// minimum change is fixed at 1e-8.
    /// </summary>
    protected MessageAsset 낿(string id, string? name = null)
    {
        MessageAsset messageAsset = new MessageAsset();
        messageAsset.Id = id;
        MessageAsset messageAsset2 = messageAsset;
        string obj = name ?? id;
        messageAsset2.Name = obj?.ToUpper();
        messageAsset.MinimumChange = 1E-08;
        return messageAsset;
    }

    /// <summary>
    /// Volume comes from Amount, and TicksLeft is set from the bar's Time.
    /// </summary>
    protected virtual HistoryItemBar 낿(HuobiKline t)
    {
        HistoryItemBar historyItemBar = new HistoryItemBar();
        historyItemBar.Close = t.Close;
        historyItemBar.High = t.High;
        historyItemBar.Low = t.Low;
        historyItemBar.Open = t.Open;
        historyItemBar.Volume = t.Amount;
        historyItemBar.Ticks = t.Ticks;
        historyItemBar.TicksLeft = t.Time.Ticks;
        return historyItemBar;
    }

    /// <summary>
    /// The quote id joins the price with one of two az strings chosen by side. A size of zero flags
    /// the level as Closed.
    /// </summary>
    protected Level2Quote 낿(QuotePriceType t, T symbol, double price, double size, DateTime time)
    {
        string name = price + az.낭낒() + ((t == QuotePriceType.Bid) ? az.넌낙() : az.넌냡());
        return new Level2Quote(t, symbol.UniqueSymbolId, name, price, size, time)
        {
            Closed = (size == 0.0),
        };
    }

    /// <summary>
    /// Volume here is Amount, whereas the tick history prefers Quantity. QuoteAssetVolume is price
    /// times amount for crypto symbols and NaN for all others.
    /// </summary>
    private void HandleUpdate(T symbol, HuobiTradeTick trade)
    {
        PushMessage(
            new TradingPlatform.BusinessLayer.Last(
                symbol.UniqueSymbolId,
                trade.Price,
                trade.Amount,
                trade.Time
            )
            {
                TradeId = trade.TradeId,
                AggressorFlag = HuobiConverter.낿(trade.Side),
                QuoteAssetVolume = ((symbol.SymbolType == SymbolType.Crypto) ? (trade.Price * trade.Amount) : double.NaN),
            }
        );
    }

    private void HandleUpdate(T symbol, HuobiQuoteBase quote)
    {
        PushMessage(new TradingPlatform.BusinessLayer.Quote(symbol.UniqueSymbolId, quote.BidPrice, quote.BidSize, quote.AskPrice, quote.AskSize, quote.Time));
    }

    /// <summary>
    /// Merges ticker, quote and trade into one DayBar. Its time comes from the first non-null of
    /// ticker, quote and trade, in that order. If all three are null, nothing is pushed.
    /// </summary>
    private void HandleUpdate(T symbol, HuobiQuoteBase quote, HuobiTradeTick trade, 낣낿 ticker)
    {
        DayBar dayBar = null;
        if (ticker != null)
        {
            dayBar ??= new DayBar(symbol.UniqueSymbolId, ticker.Time);
            dayBar.Open = ticker.Open24h;
            dayBar.High = ticker.High24h;
            dayBar.Low = ticker.Low24h;
            dayBar.Volume = ticker.AmountBaseCurrency24h;
            dayBar.QuoteAssetVolume = ((symbol.SymbolType == SymbolType.Crypto) ? ticker.VolumeQuoteCurrency24h : double.NaN);
            dayBar.Trades = ticker.TradesCount24h;
            dayBar.Change = ticker.Close - ticker.Open24h;
            // For example, a close of 110 and an Open24h of 100 give 110 × 100 / 100 − 100 = 10.
            // Under double arithmetic, an Open24h of zero yields an infinite or NaN value.
            dayBar.ChangePercentage = ticker.Close * 100.0 / ticker.Open24h - 100.0;
        }

        if (quote != null)
        {
            dayBar ??= new DayBar(symbol.UniqueSymbolId, quote.Time);
            dayBar.Ask = quote.AskPrice;
            dayBar.AskSize = quote.AskSize;
            dayBar.Bid = quote.BidPrice;
            dayBar.BidSize = quote.BidSize;
        }

        if (trade != null)
        {
            dayBar ??= new DayBar(symbol.UniqueSymbolId, trade.Time);
            dayBar.Last = trade.Price;
            dayBar.LastSize = trade.Quantity ?? trade.Amount;
        }

        if (dayBar != null)
        {
            PushMessage(dayBar);
        }
    }

    private void Log(string str, bool isDump)
    {
        // When isDump is true the message is logged at Trading level, and otherwise at System
        // level. Each entry is tagged with the connection name.
        Core.Instance.Loggers.Log(str, isDump ? LoggingLevel.Trading : LoggingLevel.System, client.ConnectionName);
    }

    private void OnTimer(object? _)
    {
        // Exceptions from the hook are caught and logged here, so they do not escape the timer's
        // thread-pool callback, where an unhandled exception would end the process.
        try
        {
            낭();
        }
        catch (Exception exception)
        {
            Core.Instance.Loggers.Log(exception, null, LoggingLevel.Error, az.낓());
        }
    }

    /// <summary>
    /// Timer hook that runs every five seconds while connected. It does nothing by default.
    /// </summary>
    protected virtual void 낭()
    {
    }

    /// <summary>
    /// Default connect check. It always succeeds, so by default the connect outcome rests on the
    /// final client step.
    /// </summary>
    protected virtual ConnectionResult 낿(CancellationToken t)
    {
        return ConnectionResult.CreateSuccess(az.냨(), null);
    }

    /// <summary>
    /// Tests membership only in the unique-id map.
    /// </summary>
    internal override bool 냶(string t)
    {
        return 냻너.ContainsKey(t);
    }

    /// <summary>
    /// Sets symbol to null and returns false when the id is not in the unique-id map.
    /// </summary>
    public override bool 낿(string t, out 낣낙 symbol)
    {
        symbol = null;
        if (냻너.TryGetValue(t, out var value))
        {
            symbol = value;
            return true;
        }

        return false;
    }

    /// <summary>
    /// A period that is already allowed is returned unchanged. Otherwise it is rounded down by
    /// range, relying on the ordering of Period values. For example, if an override drops MIN5, a
    /// MIN5 request becomes MIN1. The fallback periods themselves are not checked against
    /// AllowedPeriods.
    /// </summary>
    private Period NormalizePeriod(Period t)
    {
        if (AllowedPeriods.ContainsKey(t))
        {
            return t;
        }

        if (t < Period.MIN1)
        {
            return Period.TICK1;
        }

        if (t < Period.HOUR1)
        {
            return Period.MIN1;
        }

        if (t < Period.DAY1)
        {
            return Period.HOUR1;
        }

        return Period.DAY1;
    }

    protected HuobiGlobalPeriod 낒(Period t)
    {
        if (AllowedPeriods.TryGetValue(t, out var value))
        {
            return value;
        }

        // The exception message is an az string followed by the period.
        throw new ArgumentException(az.넌낗() + t);
    }

    /// <summary>
    /// Returns a fresh list of the exchange-id map's values, which are the same objects held in the
    /// unique-id map.
    /// </summary>
    protected virtual IList<T> 넌()
    {
        return 냻난.Values.ToList();
    }
}
/// <summary>
/// Connect creates a new CancellationTokenSource on each call, and nothing here cancels it, so only
/// the request's own token can cancel a connect. GetTrades and GetOrdersHistory delegate to
/// overloads with float arguments 0 and 100. By default, trades come back empty, order history
/// comes from the base Vendor, and the balance calculator is null.
/// </summary>
internal abstract class 낣냋 : Vendor, 낰냨
{
    internal abstract bool 냶(string p0);

    internal abstract bool IsConnected { get; }

    public abstract ConnectionResult 낿(ConnectRequestParameters p0, CancellationTokenSource p1);

    internal abstract Task<ConnectionResult> 낒(ConnectRequestParameters p0, CancellationTokenSource p1);

    public abstract bool 낿(string p0, out 낣낙 p1);

    public override ConnectionResult Connect(ConnectRequestParameters connectRequestParameters)
    {
        return 낿(connectRequestParameters, new CancellationTokenSource());
    }

    public virtual IList<MessageTrade> 낒(TradesHistoryRequestParameters t, float @as, float bo)
    {
        return new List<MessageTrade>();
    }

    public override IList<MessageTrade> GetTrades(TradesHistoryRequestParameters parameters)
    {
        return 낒(parameters, 0f, 100f);
    }

    public virtual IList<MessageOrderHistory> 낒(OrdersHistoryRequestParameters t, float @as, float bo)
    {
        return base.GetOrdersHistory(t);
    }

    public override IList<MessageOrderHistory> GetOrdersHistory(OrdersHistoryRequestParameters parameters)
    {
        return 낒(parameters, 0f, 100f);
    }

    internal virtual IBalanceCalculator? 낿(Symbol t, TradingPlatform.BusinessLayer.Account? @as)
    {
        return null;
    }
}
