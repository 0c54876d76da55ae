using System.Reflection;
using System.Xml.Serialization;
using Newtonsoft.Json.Linq;
using TDAmeritradeServer;
using TDAmeritradeVendor.Properties;
using TDAmeritradeVendor.SocketApi.AccountActivityXmlMessages;
using Order = TradingPlatform.BusinessLayer.Order;
using ActivityOrder = TDAmeritradeVendor.SocketApi.AccountActivityXmlMessages.Order;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using Vendor56 = TDAmeritradeVendor.TDAmeritradeVendor;

namespace TDAmeritradeVendor.Tests;

/// <summary>
/// One broker for all tests: the REST client pointed at it (AmeritradeRestClient.baseUri), its routes named as the
/// client sends them, and one vendor that took the token on Connect.
/// </summary>
public sealed class BrokerFixture : IDisposable
{
    public const string Token = "access-token-1";
    public TDAmeritradeBroker Server { get; } = new(Token);
    public Vendor56 Vendor { get; } = new();
    public Exception ConnectFailure { get; }
    public string Exchange { get; }

    public BrokerFixture()
    {
        Core.Instance.Initialize();
        AmeritradeRestClient.baseUri = Server.HttpUrl;
        var r = Server.Routes;
        r.UserPrincipal = a.k.넌냗(); r.Instruments = a.k.넌냐(); r.Accounts = a.k.넌냿(); r.AccountsPrefix = a.k.넌넊();
        r.OrdersInfix = a.k.넌냒(); r.PlaceSuffix = a.k.넌냃(); r.HistoryPrefix = a.k.넌냦(); r.HistorySuffix = a.k.넌냳();
        r.SymbolKey = a.k.넌낓(); r.ProjectionKey = a.k.넌낻(); r.FieldsKey = a.k.넌낔(); r.StartKey = a.k.넌낖(); r.EndKey = a.k.넌넃(); r.LoginCommand = a.metodsAndReqsNames.login;
        r.MarketType = Constants.OrderTypeMarket; r.SellInstructions = new[] { a.k.낒넉(), a.k.낒낥(), a.k.낒낼(), a.k.낒냥() };

        Exchange = Vendor.GetExchanges(CancellationToken.None)[0].Id;
        Server.AddInstrument("MSFT", Exchange, "EQUITY", "Microsoft Corp", 384.3, 245.6);
        ConnectFailure = Record.Exception(() => Vendor.Connect(Parameters(Token)));
    }

    public static ConnectRequestParameters Parameters(string token) => new(new List<SettingItem>
    {
        new SettingItemGroup("SETTINGS_AUTH", new List<SettingItem> { new SettingItemObject(Resources.ACCESSTOKEN, new OAuthResult { AccessToken = token }) })
    });

    public static T Create<T>(params object[] args) =>
        (T)Activator.CreateInstance(typeof(T), BindingFlags.Instance | BindingFlags.NonPublic, null, args, null);

    public void Dispose() => Server.Dispose();
}

public sealed class TDAmeritradeVendorTests : IClassFixture<BrokerFixture>
{
    private readonly BrokerFixture f;

    public TDAmeritradeVendorTests(BrokerFixture fixture) => f = fixture;

    [Fact]
    public void ConnectTakesThePrincipalWithTheTokenThenStopsAtTheStreamerAddress()
    {
        // The part names no connection of its own, so the program lists none from its assembly.
        Assert.DoesNotContain(Core.Instance.Connections.ConnectionsInfo, i => i.VendorAssembly == typeof(Vendor56).Assembly);
        Assert.Contains($"GET {a.k.넌냗()}", f.Server.Requests);
        // The streamer's scheme and path are hidden strings here (markers), so the socket address can't be built.
        Assert.IsAssignableFrom<ArgumentException>(f.ConnectFailure);

        var refused = Record.Exception(() => new Vendor56().Connect(BrokerFixture.Parameters("wrong")));
        Assert.Contains("Unauthorized", refused.Message);
    }

    [Fact]
    public void NonFixedSymbolThenHistoryBars()
    {
        var symbol = f.Vendor.GetNonFixedSymbol(new GetSymbolRequestParameters { SymbolId = "MSFT" });
        Assert.Equal(("MSFT", "Microsoft Corp", f.Exchange), (symbol.Name, symbol.Description, symbol.ExchangeId));
        Assert.Null(f.Vendor.GetNonFixedSymbol(new GetSymbolRequestParameters { SymbolId = "ZZZZ" }));

        var t0 = new DateTime(2024, 1, 2, 15, 0, 0, DateTimeKind.Utc);
        f.Server.Candles["MSFT"] = new() { new(t0, 370, 371, 369, 370.5, 1000), new(t0.AddMinutes(1), 370.5, 372, 370, 371.5, 800), new(t0.AddMinutes(5), 372, 373, 371, 372, 500) };
        var bars = f.Vendor.LoadHistory(new HistoryRequestParameters
        {
            SymbolId = "MSFT", Aggregation = new HistoryAggregationTime(Period.MIN1), FromTime = t0, ToTime = t0.AddMinutes(2)
        }).Cast<HistoryItemBar>().ToArray();
        Assert.Equal(new[] { t0, t0.AddMinutes(1) }, bars.Select(b => b.TimeLeft));
        Assert.Equal((370.5, 372.0, 370.0, 371.5, 800.0), (bars[1].Open, bars[1].High, bars[1].Low, bars[1].Close, bars[1].Volume));
    }

    [Fact]
    public void AccountsAndPositions()
    {
        f.Server.Cash = 2500;
        f.Server.Positions["MSFT"] = (10, 4, 101.5);
        f.Server.Positions["AAPL"] = (3, 3, 180);
        var account = Assert.Single(f.Vendor.GetAccounts(CancellationToken.None));
        Assert.Equal((f.Server.AccountId, 2500.0), (account.AccountId, account.Balance));

        var position = Assert.Single(f.Vendor.GetPositions(CancellationToken.None));
        Assert.Equal(("MSFT", Side.Buy, 6.0, 101.5), (position.SymbolId, position.Side, position.Quantity, position.OpenPrice));
    }

    [Fact]
    public void OpeningBalancesShowTheMaintenanceRequirementInItsRow()
    {
        var create = typeof(Vendor56).GetMethod("CreateInitialBalancesInfo", BindingFlags.Static | BindingFlags.NonPublic);
        var items = (IEnumerable<AdditionalInfoItem>)create.Invoke(null, new object[] { new RestApi.InitialBalances { maintenanceCall = 1, maintenanceRequirement = 250 } });
        Assert.Equal(250.0, items.Single(i => i.Id == Strings.Maintenance_Requirement_Id()).Value);
    }

    [Fact]
    public void PlaceThenCancelOrder()
    {
        f.Vendor.GetNonFixedSymbol(new GetSymbolRequestParameters { SymbolId = "MSFT" });
        var account = BrokerFixture.Create<Account>(new MessageAccount { AccountId = f.Server.AccountId }, null);
        var placed = f.Vendor.PlaceOrder(new PlaceOrderRequestParameters
        {
            Account = account, SymbolId = "MSFT", Side = Side.Buy, OrderTypeId = OrderType.Limit, Price = 300, Quantity = 5
        });
        Assert.True(placed.Status == TradingOperationResultStatus.Success, placed.Message);
        var order = Assert.Single(f.Server.Orders.Values);
        var leg = order["orderLegCollection"][0];
        Assert.Equal((5.0, "MSFT"), ((double)leg["quantity"], (string)leg["instrument"]["symbol"]));

        var id = (long)order["orderId"];
        var cancel = new CancelOrderRequestParameters { Order = BrokerFixture.Create<Order>(new MessageOpenOrder("MSFT") { OrderId = id.ToString() }, null) };
        typeof(Order).GetProperty(nameof(Order.Account)).SetValue(cancel.Order, account);
        Assert.Equal(TradingOperationResultStatus.Success, f.Vendor.CancelOrder(cancel).Status);
        Assert.Empty(f.Server.Orders);
        Assert.Equal(TradingOperationResultStatus.Failure, f.Vendor.CancelOrder(cancel).Status);
    }

    [Fact]
    public void MarketOrderFillsAtTheQuoteIntoThePositionAndTheCash()
    {
        f.Server.Cash = 10000;
        f.Server.Positions.Remove("MSFT");
        f.Server.Publish("LEVELONE_QUOTES", new JObject { ["symbol"] = "MSFT", ["BID"] = 371.1, ["ASK"] = 371.3, ["BID_SIZE"] = 300, ["ASK_SIZE"] = 200 });
        f.Vendor.GetNonFixedSymbol(new GetSymbolRequestParameters { SymbolId = "MSFT" });
        var placed = f.Vendor.PlaceOrder(new PlaceOrderRequestParameters
        {
            Account = BrokerFixture.Create<Account>(new MessageAccount { AccountId = f.Server.AccountId }, null),
            SymbolId = "MSFT", Side = Side.Buy, OrderTypeId = OrderType.Market, Quantity = 5
        });
        Assert.True(placed.Status == TradingOperationResultStatus.Success, placed.Message);
        f.Server.Orders.Clear();

        var position = Assert.Single(f.Vendor.GetPositions(CancellationToken.None));
        Assert.Equal(("MSFT", Side.Buy, 5.0, 371.3), (position.SymbolId, position.Side, position.Quantity, position.OpenPrice));
        Assert.Equal(10000 - 5 * 371.3, Assert.Single(f.Vendor.GetAccounts(CancellationToken.None)).Balance, 6);
    }

    [Fact]
    public void OffersTheOrderTypesPlaceOrderSends_ALimitOrderReachesTheBroker()
    {
        // Job: the vendor's order types (GetAllowedOrderTypes) are the three PlaceOrder builds; a limit one placed by its id.
        // The program lists no connection of the part (its GetVendorMetaData is empty), so the vendor is asked directly.
        var types = f.Vendor.GetAllowedOrderTypes(CancellationToken.None);
        Assert.Equal(new[] { OrderType.Market, OrderType.Limit, OrderType.Stop }, types.Select(t => t.Id));
        f.Vendor.GetNonFixedSymbol(new GetSymbolRequestParameters { SymbolId = "MSFT" });
        var placed = f.Vendor.PlaceOrder(new PlaceOrderRequestParameters
        {
            Account = BrokerFixture.Create<Account>(new MessageAccount { AccountId = f.Server.AccountId }, null),
            SymbolId = "MSFT", Side = Side.Buy, OrderTypeId = types[1].Id, Price = 380.5, Quantity = 2, TimeInForce = TimeInForce.GTC
        });
        Assert.True(placed.Status == TradingOperationResultStatus.Success, placed.Message);
        var order = Assert.Single(f.Server.Orders.Values);
        f.Server.Orders.Clear();
        Assert.Equal((Constants.OrderTypeLimit, 380.5), ((string)order["orderType"], (double)order["price"]));
    }

    [Fact]
    public async Task AccountActivityFillBecomesTrade()
    {
        var fill = new OrderFillMessage
        {
            ActivityTimestamp = new DateTime(2024, 1, 2, 15, 30, 0, DateTimeKind.Utc),
            Order = new ActivityOrder { OrderKey = "777", Security = new OrderSecurity { Symbol = "MSFT" } },
            ExecutionInformation = new ExecutionInformation { ID = "T1", Type = a.k.낒냨(), Quantity = 5, ExecutionPrice = 371.25, Timestamp = new DateTime(2024, 1, 2, 15, 30, 0, DateTimeKind.Utc) }
        };
        var xml = new StringWriter();
        new XmlSerializer(typeof(OrderFillMessage)).Serialize(xml, fill);
        var entry = new JObject { [a.k.낒냾()] = f.Server.AccountId, [a.k.낒낖()] = a.k.낒냍(), [a.k.낒넆()] = xml.ToString() };
        var text = new JObject { ["data"] = new JArray(new JObject { ["service"] = Resources.CRCEV_, ["command"] = "SUBS", ["content"] = new JArray(entry) }) }.ToString();

        var trade = new TaskCompletionSource<MessageTrade>(TaskCreationOptions.RunContinuationsAsynchronously);
        var vendor = new Vendor56();
        vendor.NewMessage += (_, e) => { if (e.Message is MessageTrade t) trade.TrySetResult(t); };
        using var cts = new CancellationTokenSource();
        vendor.OnConnected(cts.Token);
        // The streamer socket's message handler (the socket itself is not reached here, see Connect).
        typeof(Vendor56).GetMethod("WebSocket4Net_MessageReceived", BindingFlags.Instance | BindingFlags.NonPublic)
            .Invoke(vendor, new object[] { null, new WebSocket4Net.MessageReceivedEventArgs(text) });
        var t = await trade.Task.WaitAsync(TimeSpan.FromSeconds(10));
        vendor.Disconnect();
        Assert.Equal(("T1", "MSFT", "777", Side.Buy, 5.0, 371.25), (t.TradeId, t.SymbolId, t.OrderId, t.Side, t.Quantity, t.Price));
    }
    [Fact]
    public void SearchFindsSymbolsOnListedExchanges()
    {
        f.Server.AddInstrument("MSTR", "OTHER EXCHANGE", "EQUITY", "MicroStrategy");
        var found = f.Vendor.SearchSymbols(new SearchSymbolsRequestParameters
        {
            FilterName = "MS", ExchangeIds = new List<string> { f.Exchange },
            // The asset-type names are hidden strings here, so found symbols come through as Unknown.
            SymbolTypes = new List<SymbolType> { SymbolType.Indexes, SymbolType.Unknown }
        });
        Assert.Equal(new[] { "MSFT" }, found.Select(s => s.Id));
    }

    /// <summary>
    /// What Connect does past the streamer address it can't build here: the socket to the streamer, wired to the vendor's
    /// handler (StreamerMessages' WebSocket4Net_MessageReceived, as Connect attaches it), and the principal.
    /// </summary>
    private async Task<Vendor56> StreamingVendor()
    {
        var vendor = new Vendor56();
        var flags = BindingFlags.Instance | BindingFlags.NonPublic;
        typeof(Vendor56).GetField("_accessToken", flags).SetValue(vendor, BrokerFixture.Token);
        vendor.GetNonFixedSymbol(new GetSymbolRequestParameters { SymbolId = "MSFT" });
        var socket = new WebSocket4Net.WebSocket(f.Server.WsUrl("/ws"));
        var handler = typeof(Vendor56).GetMethod("WebSocket4Net_MessageReceived", flags);
        socket.MessageReceived += (s, e) => handler.Invoke(vendor, new[] { s, e });
        var opened = new TaskCompletionSource(TaskCreationOptions.RunContinuationsAsynchronously);
        socket.Opened += (_, _) => opened.TrySetResult();
        socket.Open();
        await opened.Task.WaitAsync(TimeSpan.FromSeconds(60));
        typeof(Vendor56).GetField("_webSocket", flags).SetValue(vendor, socket);
        typeof(Vendor56).GetField("_userPrincipal", flags).SetValue(vendor,
            AmeritradeRestClient.GetUserPrincipal(BrokerFixture.Token, CancellationToken.None));
        return vendor;
    }

    /// <summary>Subscribes, waits until the streamer holds the subscription, publishes one entry, returns the first T pushed.</summary>
    private async Task<T> StreamAfterSubscribe<T>(SubscribeQuoteType type, string service, JObject entry) where T : class
    {
        var vendor = await StreamingVendor();
        var pushed = new TaskCompletionSource<T>(TaskCreationOptions.RunContinuationsAsynchronously);
        vendor.NewMessage += (_, e) => { if (e.Message is T m) pushed.TrySetResult(m); };
        using var cts = new CancellationTokenSource();
        vendor.OnConnected(cts.Token);
        vendor.SubscribeSymbol(new SubscribeQuotesParameters { SymbolId = "MSFT", SubscribeType = type });
        await Task.Run(() => SpinWait.SpinUntil(() => f.Server.Subscriptions.GetValueOrDefault(service) == "MSFT", 60000));
        f.Server.Publish(service, entry);
        try { return await pushed.Task.WaitAsync(TimeSpan.FromSeconds(60)); }
        finally { vendor.Disconnect(); }
    }

    [Fact]
    public async Task QuoteStreamAfterSubscribe()
    {
        var q = await StreamAfterSubscribe<Quote>(SubscribeQuoteType.Quote, "LEVELONE_QUOTES",
            new JObject { ["symbol"] = "MSFT", ["BID"] = 371.1, ["ASK"] = 371.3, ["BID_SIZE"] = 300, ["ASK_SIZE"] = 200 });
        Assert.Equal(("MSFT", 371.1, 300.0, 371.3, 200.0), (q.SymbolId, q.Bid, q.BidSize, q.Ask, q.AskSize));
    }

    [Fact]
    public async Task LastStreamAfterSubscribe()
    {
        // Time and sales: its field keys are hidden strings here (markers), which the streamer stand-in sends.
        var t = new DateTime(2024, 1, 2, 15, 30, 0, DateTimeKind.Utc);
        var last = await StreamAfterSubscribe<Last>(SubscribeQuoteType.Last, "TIMESALE_EQUITY", new JObject
        {
            [Fields.Key()] = "MSFT", [Fields.BidPrice()] = new DateTimeOffset(t).ToUnixTimeMilliseconds(), [Fields.AskPrice()] = 371.2, [Fields.LastPrice()] = 150
        });
        Assert.Equal(("MSFT", 371.2, 150.0, t), (last.SymbolId, last.Price, last.Size, last.Time));
    }

    [Fact]
    public async Task Level2StreamAfterSubscribe()
    {
        var t = new DateTime(2024, 1, 2, 15, 31, 0, DateTimeKind.Utc);
        var book = await StreamAfterSubscribe<DOMQuote>(SubscribeQuoteType.Level2, "LISTED_BOOK", new JObject
        {
            [Fields.Key()] = "MSFT", [Fields.BidPrice()] = new DateTimeOffset(t).ToUnixTimeMilliseconds(),
            [Fields.AskPrice()] = new JArray(new JObject { ["0"] = 371.1, ["1"] = 300 }, new JObject { ["0"] = 371.0, ["1"] = 500 }),
            [Fields.LastPrice()] = new JArray(new JObject { ["0"] = 371.3, ["1"] = 200 })
        });
        Assert.Equal(new[] { (371.1, 300.0), (371.0, 500.0) }, book.Bids.Select(b => (b.Price, b.Size)));
        Assert.Equal(new[] { (371.3, 200.0) }, book.Asks.Select(a => (a.Price, a.Size)));
        Assert.Equal(("MSFT", t), (book.SymbolId, book.Time));
    }
}
