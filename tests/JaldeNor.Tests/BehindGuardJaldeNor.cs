using System.Text;
using BarchartServices;
using Integrity;
using StringResources;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace JaldeNor.Tests;

/// <summary>
/// The part's JaldeNor vendor behind its integrity guard. JaldeNor's static constructor checks the Authenticode
/// signature of the core's and its own file and ends the process when they are not signed, as in this build; it runs as
/// soon as the core lists the vendor's connection (any static member of the class, GetSymbolType too, runs it). This
/// vendor does what JaldeNor does after the guard, through the part's own BarchartWebServices, instrument models,
/// SymbolSubscription records and the ddfplus library: login, instruments of the allowed exchanges keyed by channel,
/// symbols, the symbol list sent to the stream on each (un)subscribe (JaldeNor's timer sends the same list within a
/// second), quotes/trades/refreshes/books turned into messages with exchange times made UTC, and history.
/// </summary>
public sealed class BehindGuardJaldeNor : Vendor
{
    public const string VENDOR_NAME = "JaldeNor (behind its guard)";
    public static string User, Password, CacheFolder;

    private BarchartWebServices webServices;
    private readonly Dictionary<string, string> exchangeByDdfCode = new();
    private readonly Dictionary<(string Name, string Exchange), BarchartWebServicesInstrument> instruments = new();
    private readonly Dictionary<string, BarchartWebServicesInstrument> instrumentsById = new();
    private readonly Dictionary<string, SymbolSubscription> subscriptions = new();
    private ddfplus.Client client;

    public static VendorMetaData GetVendorMetaData() => new()
    {
        VendorName = VENDOR_NAME,
        GetDefaultConnections = () => new List<ConnectionInfo> { CreateDefaultConnectionInfo(typeof(BehindGuardJaldeNor).Assembly, VENDOR_NAME, VENDOR_NAME, string.Empty, groupName: null) }
    };

    public static Connection CreateConnection()
    {
        var info = GetVendorMetaData().GetDefaultConnections()[0];
        info.Name = $"{VENDOR_NAME} {Guid.NewGuid():N}";
        return Core.Instance.Connections.CreateConnection(info);
    }

    public override ConnectionResult Connect(ConnectRequestParameters parameters)
    {
        webServices = new BarchartWebServices(User, Password);
        if (webServices.UserSettings == null)
            return ConnectionResult.CreateFail(Strings.NoUserSettingsMessage());
        foreach (var exchange in webServices.UserSettings.AllowedExchanges)
            foreach (var i in BarchartWebServices.LoadInstruments(exchange, CacheFolder))
            {
                exchangeByDdfCode[i.Exchange_ddf] = i.Exchange_channel;
                instruments[(i.Name, i.Exchange_channel)] = i;
                instrumentsById[i.GUID] = i;
            }
        ddfplus.Connection.Username = User;
        ddfplus.Connection.Password = Password;
        ddfplus.Connection.Mode = ddfplus.ConnectionMode.Live;
        ddfplus.Connection.Server = Strings.NoValue();
        ddfplus.Connection.Port = 0;
        client = new ddfplus.Client();
        client.NewQuote += OnNewQuote;
        client.NewBookQuote += OnNewBookQuote;
        return ConnectionResult.CreateSuccess();
    }

    public override void Disconnect()
    {
        if (client != null)
            client.Symbols = Strings.NoValue();
        ddfplus.Connection.Close();
    }

    public override IList<MessageExchange> GetExchanges(CancellationToken token)
        => webServices.UserSettings.AllowedExchanges.Select((e, i) => new MessageExchange { Id = i.ToString(), ExchangeName = e }).ToList();

    public override IList<MessageSymbol> GetSymbols(CancellationToken token) => instruments.Values.Select(i =>
    {
        var type = i.Symbol_cfi.StartsWith('F') ? SymbolType.Futures : i.Symbol_cfi.StartsWith("OC") || i.Symbol_cfi.StartsWith("OP") ? SymbolType.Options : SymbolType.Equities;
        return new MessageSymbol(i.GUID)
        {
            Name = i.Name, Description = i.Description, SymbolType = type, HistoryType = HistoryType.Last,
            ExchangeId = webServices.UserSettings.AllowedExchanges.IndexOf(i.Exchange_channel).ToString(),
            ExpirationDate = i.Symbol_expire, UnderlierId = i.UnderlierID, Root = type == SymbolType.Futures ? i.UnderlierName : null,
            QuotingCurrencyAssetID = Strings.AssetId(),
            QuotingType = type == SymbolType.Futures ? SymbolQuotingType.TickCost : SymbolQuotingType.LotSize,
            VariableTickList = new List<VariableTick> { new(i.TickSize, i.TickCost, null) }
        };
    }).ToList();

    public override void SubscribeSymbol(SubscribeQuotesParameters parameters) => Change(parameters, true);

    public override void UnSubscribeSymbol(SubscribeQuotesParameters parameters) => Change(parameters, false);

    private void Change(SubscribeQuotesParameters parameters, bool on)
    {
        var instrument = instrumentsById[parameters.SymbolId];
        var text = new StringBuilder();
        lock (subscriptions)
        {
            if (!subscriptions.TryGetValue(instrument.GUID, out var s))
                subscriptions[instrument.GUID] = s = new SymbolSubscription { Symbol = instrument };
            if (parameters.SubscribeType == SubscribeQuoteType.Level1) s.Level1 = on;
            if (parameters.SubscribeType == SubscribeQuoteType.Last) s.Trade = on;
            if (parameters.SubscribeType == SubscribeQuoteType.Level2) s.Level2 = on;
            if (!s.HasAnySubscriptions)
                subscriptions.Remove(instrument.GUID);
            foreach (var item in subscriptions.Values)
                text.Append(item + Strings.SymbolSeparator());
        }
        client.Symbols = text.ToString().TrimEnd(',');
    }

    private DateTime Utc(DateTime time, BarchartWebServicesInstrument i) => Core.Instance.TimeUtils.ConvertFromTimeZoneToUTC(time, i.TimeZone);

    private void OnNewQuote(object sender, ddfplus.Client.NewQuoteEventArgs e)
    {
        var exchange = exchangeByDdfCode.GetValueOrDefault(e.Quote.Exchange.ToString(), e.Quote.ExchangeCode);
        if (!instruments.TryGetValue((e.Quote.Symbol, exchange), out var i) && !instruments.TryGetValue((e.Quote.Symbol, e.Quote.ExchangeCode), out i))
            return;
        var current = e.Quote.Sessions[Strings.CurrentSessionKey()];
        if (e.Quote.IsRefresh && current != null)
            PushMessage(new DayBar(i.GUID, Utc(current.Timestamp, i))
            {
                Open = current.Open1 == 0 ? double.NaN : current.Open1, High = current.High == 0 ? double.NaN : current.High,
                Low = current.Low == 0 ? double.NaN : current.Low, PreviousClose = current.Previous, Last = current.Last,
                Change = current.Change != float.MinValue ? current.Change : double.NaN, Bid = e.Quote.Bid, Ask = e.Quote.Ask
            });
        else if (e.Quote.IsTrade && current != null)
            PushMessage(new Last(i.GUID, current.Last, current.LastSize, Utc(current.Timestamp, i)));
        else if (!e.Quote.IsRefresh && !e.Quote.IsTrade)
            PushMessage(new Quote(i.GUID, e.Quote.Bid, e.Quote.BidSize, e.Quote.Ask, e.Quote.AskSize, Utc(e.Quote.Timestamp, i)));
    }

    private void OnNewBookQuote(object sender, ddfplus.Client.NewBookQuoteEventArgs e)
    {
        SymbolSubscription s;
        lock (subscriptions)
            s = subscriptions.Values.FirstOrDefault(m => m.Symbol.Name == e.BookQuote.Symbol);
        if (s == null)
            return;
        var b = e.BookQuote;
        var time = Utc(b.Timestamp, s.Symbol);
        PushMessage(new DOMQuote(s.Symbol.GUID, time)
        {
            Asks = b.AskPrices.Select((p, n) => new Level2Quote(QuotePriceType.Ask, b.Symbol, Strings.AskIdPrefix() + n, p, b.AskSizes[n], time)).ToList(),
            Bids = b.BidPrices.Select((p, n) => new Level2Quote(QuotePriceType.Bid, b.Symbol, Strings.BidIdPrefix() + n, p, b.BidSizes[n], time)).ToList()
        });
    }

    public override HistoryMetadata GetHistoryMetadata(CancellationToken token) => new()
    {
        AllowedAggregations = new[] { HistoryAggregationIds.Tick, HistoryAggregationIds.Time },
        AllowedPeriodsHistoryAggregationTime = new[] { Period.MIN1, Period.MIN5, Period.MIN15, Period.MIN30, Period.HOUR1, Period.HOUR4, Period.DAY1, Period.WEEK1, Period.MONTH1 },
        AllowedHistoryTypesHistoryAggregationTime = new[] { HistoryType.Last },
        AllowedHistoryTypesHistoryAggregationTick = new[] { HistoryType.Last }
    };

    public override IList<IHistoryItem> LoadHistory(HistoryRequestParameters request)
    {
        var i = instrumentsById[request.SymbolId];
        var from = Core.Instance.TimeUtils.ConvertFromUTCToTimeZone(request.FromTime, i.TimeZone);
        var to = Core.Instance.TimeUtils.ConvertFromUTCToTimeZone(request.ToTime, i.TimeZone);
        if (request.Aggregation is HistoryAggregationTick)
            return webServices.GetTicks(i.Name, from, to).Select(t => (IHistoryItem)new HistoryItemLast { TicksLeft = Utc(t.Time, i).Ticks, Price = t.Price, Volume = t.Size }).ToList();
        var period = ((HistoryAggregationTime)request.Aggregation).Period;
        var bars = period.BasePeriod >= BasePeriod.Day ? webServices.GetBars(i.Name, from, to)
            : webServices.GetBars(i.Name, from, to, period == Period.MIN5 ? 5 : period == Period.MIN15 ? 15 : period == Period.MIN30 ? 30 : period == Period.HOUR1 ? 60 : period == Period.HOUR4 ? 240 : 1);
        return bars.Select(m => (IHistoryItem)new HistoryItemBar { TicksLeft = Utc(m.Time, i).Ticks, Open = m.Open, High = m.High, Low = m.Low, Close = m.Close, Volume = m.Volume }).ToList();
    }
}
