using QUAREVIAServer;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace QUAREVIAVendor.Tests;

public class QUAREVIAVendorTests : IClassFixture<QUAREVIAFixture>
{
    private readonly QUAREVIAFixture fixture;
    public QUAREVIAVendorTests(QUAREVIAFixture fixture) => this.fixture = fixture;

    private static T WaitFor<T>(System.Collections.Concurrent.ConcurrentQueue<Message> messages, Func<T, bool> match) where T : Message
    {
        T found = null;
        Assert.True(SpinWait.SpinUntil(() => (found = messages.OfType<T>().FirstOrDefault(match)) != null, 60000), typeof(T).Name + " did not come");
        return found;
    }

    [Fact]
    public void ConnectIsRefusedByTheMultiAssetLicence()
    {
        var info = Core.Instance.Connections.ConnectionsInfo.First(i => i.VendorName == "QUAREVIA");
        Assert.True(info.IsBuiltinBroker);
        var result = Core.Instance.Connections.CreateConnection(info, null).Connect();
        Assert.False(result.Success);
    }

    [Fact]
    public void LogsOnAndGetsAccountsAssetsAndPing()
    {
        var (vendor, _) = fixture.LoggedOn();

        var account = Assert.Single(vendor.GetAccounts(CancellationToken.None));
        Assert.Equal(QUAREVIATestServer.AccountId.ToString(), account.AccountId);
        Assert.Equal("Demo 1001", account.AccountName);

        var assets = vendor.GetAssets(CancellationToken.None);
        Assert.Equal(0.01, assets.Single(a => a.Id == "USD").MinimumChange, 10);
        Assert.Equal(1, assets.Single(a => a.Id == "JPY").MinimumChange, 10);

        Assert.Equal(PingEnum.Connected, vendor.Ping().State);
        vendor.Disconnect();
    }

    [Fact]
    public void SearchesSymbolFilesAndResolvesContracts()
    {
        var (vendor, messages) = fixture.LoggedOn();
        QUAREVIAFixture.LoadSymbolFiles(vendor, "XCME");

        var found = vendor.SearchSymbols(new SearchSymbolsRequestParameters
        {
            ExchangeIds = new List<string> { "XCME" }, SymbolTypes = new List<SymbolType> { SymbolType.Future }, FilterName = "EP",
        });
        Assert.Equal(new[] { "F.US.EPH26", "F.US.EPZ25" }, found.Select(s => s.Id).OrderBy(s => s));

        var symbol = vendor.GetNonFixedSymbol(new GetSymbolRequestParameters { SymbolId = "F.US.EPZ25" });
        Assert.Equal("E-mini S&P 500 Dec 25", symbol.Name);
        Assert.Equal(0.25, symbol.VariableTickList.Single().TickSize, 10);
        Assert.Equal(new DateTime(2025, 12, 1), symbol.MaturityDate);
        var sessions = WaitFor<MessageSessionsContainer>(messages, m => m.Id == QUAREVIATestServer.SessionInfoId.ToString());
        Assert.Equal(TimeSpan.FromHours(13.5), sessions.SessionsSets.Single().Sessions.Single(s => s.Type == SessionType.Main).OpenTime);

        var futures = vendor.GetFutureContracts(new GetFutureContractsRequestParameters { Root = "F.US.EP", ExchangeId = "XCME" });
        Assert.Equal(new[] { "F.US.EPZ25", "F.US.EPH26" }, futures.Select(f => f.Id));
        vendor.Disconnect();
    }

    [Fact]
    public void CachedSymbolFilesLoadWhenNoUpdatesHostAnswers()
    {
        var connectionId = "test-" + Guid.NewGuid().ToString("N");
        new SymbolSearchFtpFileWrapper().Connect(new[] { "XCME" }, connectionId, null, CancellationToken.None);

        var offline = new SymbolSearchFtpFileWrapper();
        var url = SymbolSearchFtpFileWrapper.UpdatesHostUrl;
        SymbolSearchFtpFileWrapper.UpdatesHostUrl = "http://127.0.0.1:1";
        try
        {
            offline.Connect(new[] { "XCME" }, connectionId, null, CancellationToken.None);
        }
        finally
        {
            SymbolSearchFtpFileWrapper.UpdatesHostUrl = url;
        }
        Assert.NotEmpty(offline.SymbolSearchInfos);
    }

    [Fact]
    public void SubscribedSymbolGetsBidAskAndTrades()
    {
        var (vendor, messages) = fixture.LoggedOn();
        vendor.GetFutureContracts(new GetFutureContractsRequestParameters { Root = "F.US.EP", ExchangeId = "XCME" });

        vendor.SubscribeSymbol(new SubscribeQuotesParameters("F.US.EPZ25", SubscribeQuoteType.Quote));
        vendor.SubscribeSymbol(new SubscribeQuotesParameters("F.US.EPZ25", SubscribeQuoteType.Last));

        var quote = WaitFor<Quote>(messages, q => !double.IsNaN(q.Bid) && !double.IsNaN(q.Ask));
        Assert.Equal(5999.75, quote.Bid, 6);
        Assert.Equal(6000.25, quote.Ask, 6);
        Assert.Equal(12, quote.BidSize, 6);
        vendor.Disconnect();
    }

    [Fact]
    public void LoadsMinuteBarsOldestFirst()
    {
        var (vendor, _) = fixture.LoggedOn();
        vendor.GetFutureContracts(new GetFutureContractsRequestParameters { Root = "F.US.EP", ExchangeId = "XCME" });

        var to = DateTime.UtcNow;
        var bars = vendor.LoadHistory(new HistoryRequestParameters
        {
            SymbolId = "F.US.EPZ25", Aggregation = new HistoryAggregationTime(Period.MIN1), FromTime = to.AddMinutes(-30), ToTime = to,
            CancellationToken = CancellationToken.None,
        }).Cast<HistoryItemBar>().ToList();

        Assert.InRange(bars.Count, 29, 31);
        Assert.True(bars.Zip(bars.Skip(1)).All(p => p.First.TimeLeft < p.Second.TimeLeft));
        Assert.All(bars, b => Assert.InRange(b.Close, 5998, 6002));
        Assert.All(bars, b => Assert.True(b.High >= Math.Max(b.Open, b.Close) && b.Low <= Math.Min(b.Open, b.Close)));
        vendor.Disconnect();
    }

    [Fact]
    public void PlacesFillsAndCancelsOrders()
    {
        var (vendor, messages) = fixture.LoggedOn();
        var account = QUAREVIAFixture.CoreObject<Account>(vendor.GetAccounts(CancellationToken.None).Single());
        vendor.GetFutureContracts(new GetFutureContractsRequestParameters { Root = "F.US.CLE", ExchangeId = "XNYM" });
        var symbol = QUAREVIAFixture.CoreObject<Symbol>(new MessageSymbol("F.US.CLEF26"));

        PlaceOrderRequestParameters Order(string type, Side side, double price) => new()
        {
            Symbol = symbol, Account = account, Side = side, OrderTypeId = type, Quantity = 2, Price = price, TriggerPrice = double.NaN,
            TimeInForce = TimeInForce.Day, AdditionalParameters = new List<SettingItem>(), CancellationToken = CancellationToken.None,
        };

        var market = vendor.PlaceOrder(Order("Market", Side.Buy, double.NaN));
        Assert.True(market.Status == TradingOperationResultStatus.Success, market.Message);
        var position = WaitFor<MessageOpenPosition>(messages, p => p.SymbolId == "F.US.CLEF26");
        Assert.Equal(Side.Buy, position.Side);
        Assert.Equal(2, position.Quantity, 6);
        Assert.Equal(60.01, position.OpenPrice, 6);
        var trade = WaitFor<MessageTrade>(messages, t => t.OrderId == market.OrderId);
        Assert.Equal(60.01, trade.Price, 6);

        var limit = vendor.PlaceOrder(Order("Limit", Side.Buy, 55));
        Assert.True(limit.Status == TradingOperationResultStatus.Success, limit.Message);
        var open = WaitFor<MessageOpenOrder>(messages, o => o.OrderId == limit.OrderId);
        Assert.Equal(55, open.Price, 6);
        Assert.Equal(OrderStatus.Opened, open.Status);

        vendor.CancelOrder(new CancelOrderRequestParameters { OrderId = limit.OrderId });
        WaitFor<MessageCloseOrder>(messages, c => c.OrderId == limit.OrderId);
        vendor.Disconnect();
    }
    [Fact]
    public void ClosingFillBooksItsRealisedLossIntoTheBalance()
    {
        var (vendor, messages) = fixture.LoggedOn();
        var account = QUAREVIAFixture.CoreObject<Account>(vendor.GetAccounts(CancellationToken.None).Single());
        vendor.GetFutureContracts(new GetFutureContractsRequestParameters { Root = "F.US.CLE", ExchangeId = "XNYM" });
        var symbol = QUAREVIAFixture.CoreObject<Symbol>(new MessageSymbol("F.US.CLEF26"));
        vendor.OnConnected(CancellationToken.None);
        var before = WaitFor<MessageAccount>(messages, a => a.Balance > 0).Balance;

        // bought 2 at the ask 60.01, sold 2 at the bid 59.99: 2 ticks of 10 USD on 2 contracts lost
        foreach (var side in new[] { Side.Buy, Side.Sell })
            Assert.Equal(TradingOperationResultStatus.Success, vendor.PlaceOrder(new PlaceOrderRequestParameters
            {
                Symbol = symbol, Account = account, Side = side, OrderTypeId = "Market", Quantity = 2, Price = double.NaN, TriggerPrice = double.NaN,
                TimeInForce = TimeInForce.Day, AdditionalParameters = new List<SettingItem>(), CancellationToken = CancellationToken.None,
            }).Status);
        WaitFor<MessageAccount>(messages, a => Math.Abs(a.Balance - (before - 40)) < 1e-6);
        vendor.Disconnect();
    }

    [Fact]
    public void OrderOfAnUnknownAccountIsRefusedWithTheServersText()
    {
        var (vendor, messages) = fixture.LoggedOn();
        vendor.GetFutureContracts(new GetFutureContractsRequestParameters { Root = "F.US.CLE", ExchangeId = "XNYM" });
        var account = QUAREVIAFixture.CoreObject<Account>(new MessageAccount { AccountId = "999", AccountName = "other" });

        var result = vendor.PlaceOrder(new PlaceOrderRequestParameters
        {
            Symbol = QUAREVIAFixture.CoreObject<Symbol>(new MessageSymbol("F.US.CLEF26")), Account = account, Side = Side.Sell,
            OrderTypeId = "Market", Quantity = 1, Price = double.NaN, TriggerPrice = double.NaN, TimeInForce = TimeInForce.Day,
            AdditionalParameters = new List<SettingItem>(), CancellationToken = CancellationToken.None,
        });

        Assert.Equal(TradingOperationResultStatus.Failure, result.Status);
        Assert.Equal("Refuse", result.Message);
        WaitFor<MessageDealTicket>(messages, t => t.Text == "Unknown account");
        vendor.Disconnect();
    }

    [Fact]
    public void SuspensionTimeIsSentAsTheOrdersSuspensionNotItsActivation()
    {
        // Mended: the suspension time was written into the order's activation time.
        var (vendor, _) = fixture.LoggedOn();
        vendor.GetFutureContracts(new GetFutureContractsRequestParameters { Root = "F.US.CLE", ExchangeId = "XNYM" });
        var account = QUAREVIAFixture.CoreObject<Account>(vendor.GetAccounts(CancellationToken.None).Single());

        var result = vendor.PlaceOrder(new PlaceOrderRequestParameters
        {
            Symbol = QUAREVIAFixture.CoreObject<Symbol>(new MessageSymbol("F.US.CLEF26")), Account = account, Side = Side.Buy,
            OrderTypeId = "Limit", Quantity = 1, Price = 50, TriggerPrice = double.NaN, TimeInForce = TimeInForce.Day,
            CancellationToken = CancellationToken.None,
            AdditionalParameters = new List<SettingItem>
            {
                new SettingItemBoolean("Suspension time enable", true),
                new SettingItemDateTime("Suspension time", new DateTime(2025, 1, 2, 15, 30, 0, DateTimeKind.Utc)),
            },
        });

        Assert.Equal(TradingOperationResultStatus.Success, result.Status);
        var sent = fixture.Server.Received.SelectMany(m => m.OrderRequests).Last(r => r.NewOrder != null).NewOrder.Order;
        Assert.Null(sent.ActivationUtcTimestamp);
        Assert.Equal(new TimeSpan(15, 30, 0), sent.SuspensionUtcTimestamp?.TimeOfDay);
        vendor.CancelOrder(new CancelOrderRequestParameters { OrderId = result.OrderId });
        vendor.Disconnect();
    }
    [Fact]
    public void SymbolFileListingReadsTheModificationTime()
    {
        // Mended: the listing's "mtime" was named for DataContract only, so the JSON reader left the time unset and a
        // changed file of the same size was never downloaded again.
        var items = System.Text.Json.JsonSerializer.Deserialize<ServerFileInfoItem[]>(
            "[{\"name\":\"MDXME_XCME.zip\",\"type\":\"file\",\"mtime\":\"2025-01-02T03:04:05Z\",\"size\":10}]",
            new System.Text.Json.JsonSerializerOptions(System.Text.Json.JsonSerializerDefaults.Web));
        Assert.Equal(new DateTime(2025, 1, 2, 3, 4, 5, DateTimeKind.Utc), items.Single().ModificationTime.ToUniversalTime());
    }
}
