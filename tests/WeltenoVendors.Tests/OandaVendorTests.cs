using OandaServer;
using OandaV20Vendor.OandaAPIWrapper;
using TradingPlatform.BusinessLayer;
using static OandaServer.OandaTestServer;

namespace WeltenoVendors.Tests;

/// <summary>
/// The replacement broker (one netting account, EUR/USD and gold) and one connection of the vendor behind its licence
/// check; Credentials' practice addresses point at the server.
/// </summary>
public sealed class OandaFixture : IDisposable
{
    public const string Token = "oanda-token";
    public const string AccountId = "101-001-100-001";
    public static readonly DateTime Hour = new(2024, 3, 4, 10, 0, 0, DateTimeKind.Utc);

    public OandaTestServer Server { get; } = new(Token);
    public Connection Connection { get; }

    public OandaFixture()
    {
        Server.AddAccount(AccountId, "USD", 10_000);
        Server.AddInstrument("EUR_USD", "EUR/USD", "CURRENCY", 5);
        Server.AddInstrument("XAU_USD", "Gold", "METAL", 3);
        Server.AddInstrument("GBP_USD", "GBP/USD", "CURRENCY", 5);
        Server.AddCandles("EUR_USD", "H1", new Candle(Hour, 1.0850, 1.0870, 1.0840, 1.0860, 120), new Candle(Hour.AddHours(1), 1.0860, 1.0880, 1.0855, 1.0875, 95));
        Credentials.PracticeRestUri = Server.Url;
        Credentials.PracticeStreamingUri = Server.Url;

        Core.Instance.Initialize();
        Connection = BehindLicenceOandaVendor.CreateConnection(Token);
        var result = Connection.Connect();
        Assert.True(result.Success, result.Message);
    }

    /// <summary>A symbol by its instrument id (its name is the instrument's display name).</summary>
    public Symbol Symbol(string id) => Connection.BusinessObjects.Symbols.Single(s => s.Id == id);

    public static void WaitFor(Func<bool> condition, string what)
        => Assert.True(SpinWait.SpinUntil(condition, TimeSpan.FromSeconds(60)), "Timed out waiting for " + what);

    public void Dispose()
    {
        Connection.Disconnect();
        Server.Dispose();
    }
}

[CollectionDefinition(Name)]
public sealed class OandaCollection : ICollectionFixture<OandaFixture>
{
    public const string Name = "Oanda";
}

[Collection(OandaCollection.Name)]
public sealed class OandaVendorTests
{
    private readonly OandaFixture fixture;

    public OandaVendorTests(OandaFixture fixture) => this.fixture = fixture;

    [Fact]
    public void ConnectIsRefusedByTheMultiAssetLicence()
    {
        var info = Core.Instance.Connections.ConnectionsInfo.Single(i => i.VendorName == "Oanda");
        var result = Core.Instance.Connections.CreateConnection(info, null).Connect();

        Assert.False(result.Success);
        Assert.Contains("multi-asset package", result.Message);
    }

    [Fact]
    public void AccountAndInstrumentsLoadOnConnect()
    {
        var account = fixture.Connection.BusinessObjects.Accounts.Single();
        Assert.Equal((OandaFixture.AccountId, 10_000d), (account.Id, account.Balance));

        var eur = fixture.Symbol("EUR_USD");
        Assert.Equal(0.00001, eur.TickSize, 10);
        Assert.Equal(SymbolType.Forex, eur.SymbolType);
        Assert.Equal(3, fixture.Connection.BusinessObjects.Symbols.Length);
    }

    [Fact]
    public void StreamedPricesReachTheSubscribedSymbol()
    {
        var eur = fixture.Symbol("EUR_USD");
        var quotes = new List<Quote>();
        QuoteHandler onQuote = (_, q) => { lock (quotes) quotes.Add(q); };
        eur.NewQuote += onQuote;
        try
        {
            OandaFixture.WaitFor(() =>
            {
                fixture.Server.PublishPrice("EUR_USD", DateTime.UtcNow, 1.08501, 1_000_000, 1.08512, 2_000_000);
                lock (quotes) return quotes.Any(q => q.Bid == 1.08501);
            }, "a streamed quote");
            var quote = quotes.First(q => q.Bid == 1.08501);
            Assert.Equal(1.08512, quote.Ask);
        }
        finally
        {
            eur.NewQuote -= onQuote;
        }
    }

    [Fact]
    public void HourBarsLoadFromTheCandles()
    {
        var bars = fixture.Symbol("EUR_USD").GetHistory(Period.HOUR1, OandaFixture.Hour, OandaFixture.Hour.AddHours(2)).Cast<HistoryItemBar>().ToArray();

        Assert.Equal(2, bars.Length);
        Assert.Equal((OandaFixture.Hour, 1.085, 1.087, 1.084, 1.086), (bars[0].TimeLeft, bars[0].Open, bars[0].High, bars[0].Low, bars[0].Close));
        Assert.Equal(1.0875, bars[1].Close);
    }

    [Fact]
    public void LimitOrderIsPlacedAtItsPriceThenCancelled()
    {
        var placed = Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
        {
            Symbol = fixture.Symbol("EUR_USD"), Account = fixture.Connection.BusinessObjects.Accounts.Single(), Side = Side.Sell,
            OrderTypeId = OrderType.Limit, Price = 1.0950, Quantity = 2500, TimeInForce = TimeInForce.GTC
        });
        Assert.Equal(TradingOperationResultStatus.Success, placed.Status);

        var sent = fixture.Server.PendingOrders(OandaFixture.AccountId).Single();
        Assert.Equal(("LIMIT", "-2500", "1.095", "GTC"), ((string)sent["type"], (string)sent["units"], (string)sent["price"], (string)sent["timeInForce"]));
        var id = (string)sent["id"];
        OandaFixture.WaitFor(() => Core.Instance.GetOrderById(id, fixture.Connection.Id) != null, "the order");
        var order = Core.Instance.GetOrderById(id, fixture.Connection.Id);
        Assert.Equal((1.095, Side.Sell), (order.Price, order.Side));

        Assert.Equal(TradingOperationResultStatus.Success, Core.Instance.CancelOrder(new CancelOrderRequestParameters { Order = order }).Status);
        Assert.Empty(fixture.Server.PendingOrders(OandaFixture.AccountId));
        OandaFixture.WaitFor(() => Core.Instance.GetOrderById(id, fixture.Connection.Id) == null, "the order to leave");
    }

    [Fact]
    public void MarketBuyFillsAtTheAskAndOpensAPosition()
    {
        fixture.Server.PublishPrice("XAU_USD", DateTime.UtcNow, 2050.10, 100, 2050.60, 100);
        var placed = Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
        {
            Symbol = fixture.Symbol("XAU_USD"), Account = fixture.Connection.BusinessObjects.Accounts.Single(), Side = Side.Buy,
            OrderTypeId = OrderType.Market, Quantity = 3, TimeInForce = TimeInForce.GTC
        });
        Assert.Equal(TradingOperationResultStatus.Success, placed.Status);

        OandaFixture.WaitFor(() => fixture.Connection.BusinessObjects.Positions.Any(p => p.Symbol.Id == "XAU_USD"), "the position");
        var position = fixture.Connection.BusinessObjects.Positions.Single(p => p.Symbol.Id == "XAU_USD");
        Assert.Equal((2050.6, 3d, Side.Buy), (position.OpenPrice, position.Quantity, position.Side));
    }

    [Fact]
    public void LimitBuyAboveTheAskFillsAtOnceAtTheAsk()
    {
        fixture.Server.PublishPrice("EUR_USD", DateTime.UtcNow, 1.08501, 1_000_000, 1.08512, 2_000_000);
        var placed = Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
        {
            Symbol = fixture.Symbol("EUR_USD"), Account = fixture.Connection.BusinessObjects.Accounts.Single(), Side = Side.Buy,
            OrderTypeId = OrderType.Limit, Price = 1.0900, Quantity = 1000, TimeInForce = TimeInForce.GTC
        });
        Assert.Equal(TradingOperationResultStatus.Success, placed.Status);

        OandaFixture.WaitFor(() => fixture.Connection.BusinessObjects.Positions.Any(p => p.Symbol.Id == "EUR_USD"), "the position");
        Assert.Equal((1.08512, 1000d), fixture.Connection.BusinessObjects.Positions.Where(p => p.Symbol.Id == "EUR_USD").Select(p => (p.OpenPrice, p.Quantity)).Single());
        Assert.Empty(fixture.Server.PendingOrders(OandaFixture.AccountId));
    }

    [Fact]
    public void ClosingAPositionBooksItsProfitOrLossIntoTheBalance()
    {
        var account = fixture.Connection.BusinessObjects.Accounts.Single();
        var balance = account.Balance;
        void OpenAndClose(double ask, double bid)
        {
            fixture.Server.PublishPrice("XAU_USD", DateTime.UtcNow, ask - 0.5, 100, ask, 100);
            Assert.Equal(TradingOperationResultStatus.Success, Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
            {
                Symbol = fixture.Symbol("XAU_USD"), Account = account, Side = Side.Buy, OrderTypeId = OrderType.Market, Quantity = 2, TimeInForce = TimeInForce.GTC
            }).Status);
            OandaFixture.WaitFor(() => fixture.Connection.BusinessObjects.Positions.Any(p => p.Symbol.Id == "XAU_USD" && p.Quantity == 2), "the position");
            fixture.Server.PublishPrice("XAU_USD", DateTime.UtcNow, bid, 100, bid + 0.5, 100);
            var closed = Core.Instance.ClosePosition(fixture.Connection.BusinessObjects.Positions.Single(p => p.Symbol.Id == "XAU_USD" && p.Quantity == 2));
            Assert.True(closed.Status == TradingOperationResultStatus.Success, closed.Message);
            OandaFixture.WaitFor(() => !fixture.Connection.BusinessObjects.Positions.Any(p => p.Symbol.Id == "XAU_USD" && p.Quantity == 2), "the position to close");
        }

        // 2 ounces bought at 2050.60, sold at 2060.10: +19; then bought at 2060.60, sold at 2051.10: -19 (the balance as it was)
        OpenAndClose(2050.60, 2060.10);
        OandaFixture.WaitFor(() => Math.Abs(account.Balance - (balance + 19)) < 1e-6, $"the profit in the balance ({account.Balance})");
        OpenAndClose(2060.60, 2051.10);
        OandaFixture.WaitFor(() => Math.Abs(account.Balance - balance) < 1e-6, $"the loss in the balance ({account.Balance})");
    }

    [Fact]
    public void ClosingPartOfAPositionLeavesTheRestOfItsTradeOpen()
    {
        // bought and closed at 2050.60, so the balance stays as it was
        var account = fixture.Connection.BusinessObjects.Accounts.Single();
        fixture.Server.PublishPrice("XAU_USD", DateTime.UtcNow, 2050.60, 100, 2050.60, 100);
        Assert.Equal(TradingOperationResultStatus.Success, Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
        {
            Symbol = fixture.Symbol("XAU_USD"), Account = account, Side = Side.Buy, OrderTypeId = OrderType.Market, Quantity = 5, TimeInForce = TimeInForce.GTC
        }).Status);
        OandaFixture.WaitFor(() => fixture.Connection.BusinessObjects.Positions.Any(p => p.Symbol.Id == "XAU_USD" && p.Quantity == 5), "the position");
        var position = fixture.Connection.BusinessObjects.Positions.Single(p => p.Symbol.Id == "XAU_USD" && p.Quantity == 5);

        var closed = Core.Instance.ClosePosition(new ClosePositionRequestParameters { Position = position, CloseQuantity = 2 });
        Assert.True(closed.Status == TradingOperationResultStatus.Success, closed.Message);
        Assert.Equal("3", (string)fixture.Server.OpenTrades(OandaFixture.AccountId).Single(t => (string)t["id"] == position.Id)["currentUnits"]);

        Assert.Equal(TradingOperationResultStatus.Success, Core.Instance.ClosePosition(position).Status);
        OandaFixture.WaitFor(() => fixture.Connection.BusinessObjects.Positions.All(p => p.Id != position.Id), "the rest to close");
    }

    [Fact]
    public void OnTheNettingAccountASellReducesTheLongsAndBooksTheirProfitOrLoss()
    {
        var account = fixture.Connection.BusinessObjects.Accounts.Single();
        var balance = account.Balance;
        double Net() => fixture.Connection.BusinessObjects.Positions.Where(p => p.Symbol.Id == "XAU_USD").Sum(p => p.Side == Side.Buy ? p.Quantity : -p.Quantity);
        void Trade(Side side, double quantity, double price)
        {
            fixture.Server.PublishPrice("XAU_USD", DateTime.UtcNow, price, 100, price, 100);
            var target = Net() + (side == Side.Buy ? quantity : -quantity);
            Assert.Equal(TradingOperationResultStatus.Success, Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
            {
                Symbol = fixture.Symbol("XAU_USD"), Account = account, Side = side, OrderTypeId = OrderType.Market, Quantity = quantity, TimeInForce = TimeInForce.GTC
            }).Status);
            OandaFixture.WaitFor(() => Net() == target, $"the position after the {side}");
        }

        // the gold longs these tests leave were bought at 2050.60, so whichever a sell reduces first gains 9.50 an ounce at 2060.10
        Trade(Side.Buy, 2, 2050.60);
        var held = Net();
        Trade(Side.Sell, held, 2060.10);
        OandaFixture.WaitFor(() => Math.Abs(account.Balance - (balance + 9.5 * held)) < 1e-6, $"the profit in the balance ({account.Balance})");
        Trade(Side.Buy, held, 2050.60);
        Trade(Side.Sell, held, 2041.10);
        OandaFixture.WaitFor(() => Math.Abs(account.Balance - balance) < 1e-6, $"the loss in the balance ({account.Balance})");
        Assert.DoesNotContain(fixture.Connection.BusinessObjects.Positions, p => p.Symbol.Id == "XAU_USD");
    }

    private sealed class QuietRatesSession : OandaV20Vendor.OandaAPIWrapper.StreamSessions.StreamSession<OandaV20Vendor.OandaAPIWrapper.DataTypes.Price>
    {
        protected override TimeSpan TimeToDiconnect => TimeSpan.FromSeconds(1);
        public QuietRatesSession(Credentials c) => requestUrl = $"{c.StreamingUri}/v3/accounts/{OandaFixture.AccountId}/pricing/stream?instruments=GBP_USD";
    }

    [Fact]
    public void AStreamThatFallsSilentIsDroppedAfterItsSilenceLimit()
    {
        // the server's first heartbeat comes after 5 s, so the stream is silent for longer than the 1 s limit
        var credentials = new Credentials(EEnvironment.Practice, OandaFixture.Token);
        using var session = new QuietRatesSession(credentials);
        session.StartSession(credentials);
        Assert.True(SpinWait.SpinUntil(() => !session.SessionIsActive, TimeSpan.FromSeconds(4)), "the silent session still reports active");
    }

    [Fact]
    public void MarketOrderWithoutAPriceIsRefusedWithTheBrokersMessage()
    {
        var placed = Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
        {
            Symbol = fixture.Symbol("GBP_USD"), Account = fixture.Connection.BusinessObjects.Accounts.Single(), Side = Side.Buy,
            OrderTypeId = OrderType.Market, Quantity = 1, TimeInForce = TimeInForce.GTC
        });

        Assert.Equal(TradingOperationResultStatus.Failure, placed.Status);
        Assert.Contains("market is halted", placed.Message);
    }
}
