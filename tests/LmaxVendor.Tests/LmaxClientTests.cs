using Com.Lmax.Api;
using Com.Lmax.Api.Order;
using Com.Lmax.Api.OrderBook;
using TradingPlatform.BusinessLayer;
using TimeInForce = Com.Lmax.Api.TimeInForce;

namespace LmaxVendor.Tests;

[Collection(LmaxCollection.Name)]
public sealed class LmaxClientTests
{
    private static readonly DateTime Day = new(2024, 1, 2, 10, 0, 0, DateTimeKind.Utc);
    private readonly LmaxFixture fixture;

    public LmaxClientTests(LmaxFixture fixture) => this.fixture = fixture;

    private static long Ms(DateTime time) => new DateTimeOffset(time).ToUnixTimeMilliseconds();

    [Fact]
    public void Connect_WithWrongPassword_IsRefusedWithTheBrokersReason()
    {
        var client = new LmaxClient();
        string error = null;

        Assert.False(client.Connect(LmaxFixture.User, "wrong", LmaxClientConnectionType.NET, ref error, true, CancellationToken.None));
        Assert.Equal("Incorrect username/password", error);
        Assert.False(client.IsLoggedOn());
    }

    [Fact]
    public void Instruments_AreReadOverAllPages_AndFoundByUpperCaseName()
    {
        List<Instrument> instruments = fixture.Client.GetInstruments();

        Assert.Equal(30, instruments.Count);
        Assert.Equal(LmaxFixture.GbpUsd, fixture.Client.GetInstrumentID("GBP/USD"));
        Assert.Equal(LmaxFixture.EurUsd, fixture.Client.GetInstrumentID("EURUSD"));
        Assert.Equal("EUR/USD", fixture.Client.GetInstrument(LmaxFixture.EurUsd).Name);
        Assert.Equal(-1, fixture.Client.GetInstrumentID("eur/usd"));
    }

    [Fact]
    public void Heartbeat_RaisesPingSuccess()
    {
        int successes = 0;
        Action onSuccess = () => Interlocked.Increment(ref successes);
        fixture.Client.OnPingSuccsess += onSuccess;
        try
        {
            fixture.Client.SendHeartBeatRequest("7");
            Assert.Equal(1, successes);
        }
        finally
        {
            fixture.Client.OnPingSuccsess -= onSuccess;
        }
    }

    [Fact]
    public void SubscribedOrderBook_DeliversTheBrokersPrices()
    {
        Assert.True(fixture.Client.Subscribe(LmaxFixture.GbpUsd));
        Thread.Sleep(300);
        fixture.Broker.SetPrice(LmaxFixture.GbpUsd, 1.27001m, 1.27011m, Ms(DateTime.UtcNow));

        var book = fixture.WaitForMessage<OrderBookEvent>(e => e.InstrumentId == LmaxFixture.GbpUsd && e.BidPrices.Count > 0 && e.BidPrices[0].Price == 1.27001m);
        Assert.Equal(1.27011m, book.AskPrices[0].Price);
    }

    [Fact]
    public void BarHistory_IsBuiltFromTheDownloadedCsvFile()
    {
        fixture.Broker.SetPrice(LmaxFixture.EurUsd, 1.1000m, 1.1002m, Ms(Day.AddSeconds(10)));
        fixture.Broker.SetPrice(LmaxFixture.EurUsd, 1.1010m, 1.1012m, Ms(Day.AddSeconds(40)));
        fixture.Broker.SetPrice(LmaxFixture.EurUsd, 1.0990m, 1.0992m, Ms(Day.AddSeconds(65)));

        var bars = fixture.Client.HistoryBarDataRequest(new HistoryRequestParameters
        {
            SymbolId = LmaxFixture.EurUsd.ToString(),
            Aggregation = new HistoryAggregationTime(Period.MIN1, HistoryType.Bid),
            FromTime = Day,
            ToTime = Day.AddMinutes(5),
        }).Cast<HistoryItemBar>().ToList();

        Assert.Equal(2, bars.Count);
        Assert.Equal(Day.Ticks, bars[0].TicksLeft);
        Assert.Equal((1.1000, 1.1010, 1.1000, 1.1010), (bars[0].Open, bars[0].High, bars[0].Low, bars[0].Close));
        Assert.Equal(1.0990, bars[1].Close);

        var ticks = fixture.Client.HistoryTickDataRequest(new HistoryRequestParameters
        {
            SymbolId = LmaxFixture.EurUsd.ToString(),
            Aggregation = new HistoryAggregationTick(HistoryType.Last),
            FromTime = Day,
            ToTime = Day.AddSeconds(50),
        }).Cast<HistoryItemTick>().ToList();

        Assert.Equal(new[] { 1.1000, 1.1010 }, ticks.Select(t => t.Bid));
        Assert.Equal(1.1012, ticks[1].Ask);
    }

    [Fact]
    public void MarketOrder_FillsAndThePositionCloses()
    {
        fixture.Broker.SetPrice(LmaxFixture.EurUsd, 1.2000m, 1.2002m, Ms(DateTime.UtcNow));

        Assert.True(fixture.Client.PlaceOrder(new MarketOrderSpecification("1001", LmaxFixture.EurUsd, 2m, TimeInForce.ImmediateOrCancel, null, null), out string orderId), orderId);
        var execution = fixture.WaitForMessage<Execution>(e => e.Order.InstructionId == "1001");
        Assert.Equal(orderId, execution.Order.OrderId);
        Assert.Equal(1.2002m, execution.Price);
        Assert.Equal(2m, fixture.Broker.PositionOf(LmaxFixture.EurUsd));

        Assert.True(fixture.Client.ClosePosition(new ClosingOrderSpecification("1002", LmaxFixture.EurUsd, "1001", -2m), out string error), error);
        fixture.WaitForMessage<Execution>(e => e.Order.InstructionId == "1002");
        Assert.Equal(0m, fixture.Broker.PositionOf(LmaxFixture.EurUsd));
    }

    [Fact]
    public void LimitOrder_CrossingTheBook_FillsAtOnceAtTheAsk()
    {
        const long pair = 4100;
        fixture.Broker.SetPrice(pair, 1.3000m, 1.3002m, Ms(DateTime.UtcNow));

        Assert.True(fixture.Client.PlaceOrder(new LimitOrderSpecification("4001", pair, 1.3010m, 1m, TimeInForce.GoodTilCancelled, null, null), out string orderId), orderId);
        Assert.Equal(1.3002m, fixture.WaitForMessage<Execution>(e => e.Order.InstructionId == "4001").Price);
        Assert.Equal(1m, fixture.Broker.PositionOf(pair));
        Assert.DoesNotContain("4001", fixture.Broker.WorkingOrders);
    }

    [Fact]
    public void AccountSubscription_GetsTheBalanceAFillCharged()
    {
        const long pair = 4101;
        fixture.Broker.SetPrice(pair, 1.5000m, 1.5002m, Ms(DateTime.UtcNow));
        fixture.Client.CheckAccountStateRequest();
        decimal before = fixture.Broker.Balance;

        Assert.True(fixture.Client.PlaceOrder(new MarketOrderSpecification("5001", pair, 1m, TimeInForce.ImmediateOrCancel, null, null), out string orderId), orderId);
        fixture.WaitForMessage<Execution>(e => e.Order.InstructionId == "5001");
        Assert.True(fixture.Broker.Balance < before);
        fixture.WaitForMessage<Com.Lmax.Api.Account.AccountStateEvent>(e => e.Balance == fixture.Broker.Balance);
    }

    [Fact]
    public void AccountSubscription_GetsTheBalanceWithTheRealisedProfitOfAClose()
    {
        const long pair = 4102;
        fixture.Broker.SetPrice(pair, 1.5000m, 1.5002m, Ms(DateTime.UtcNow));
        fixture.Client.CheckAccountStateRequest();
        decimal before = fixture.Broker.Balance;

        Assert.True(fixture.Client.PlaceOrder(new MarketOrderSpecification("5101", pair, 1m, TimeInForce.ImmediateOrCancel, null, null), out string orderId), orderId);
        fixture.WaitForMessage<Execution>(e => e.Order.InstructionId == "5101");
        fixture.Broker.SetPrice(pair, 1.5100m, 1.5102m, Ms(DateTime.UtcNow));
        Assert.True(fixture.Client.ClosePosition(new ClosingOrderSpecification("5102", pair, "5101", -1m), out string error), error);

        // (1.5100 - 1.5002) x 1 lot x 10,000, less 0.25 per 10,000 of each fill's notional
        decimal expected = before + 98m - 0.25m * 1.5002m - 0.25m * 1.5100m;
        fixture.WaitForMessage<Com.Lmax.Api.Account.AccountStateEvent>(e => e.Balance == expected);
    }

    [Fact]
    public void LimitOrder_TakesNewStops_AndWorksUntilCancelled()
    {
        Assert.True(fixture.Client.PlaceOrder(new LimitOrderSpecification("2001", LmaxFixture.GbpUsd, 1.1m, 1m, TimeInForce.GoodTilCancelled, 0.002m, null), out string orderId), orderId);
        Assert.Contains("2001", fixture.Broker.WorkingOrders);
        Assert.Equal(0.002m, fixture.Client.GetOrderByOrderId(orderId).StopLossOffset);

        Assert.Equal(string.Empty, fixture.Client.UpdateOrder(LmaxFixture.GbpUsd, "2003", "2001", 0.003m, 0.004m));
        Assert.True(SpinWait.SpinUntil(() => fixture.Client.GetLatestOrderByOrderId(orderId).StopProfitOffset == 0.004m, 60000));
        Assert.Equal(0.003m, fixture.Client.GetLatestOrderByOrderId(orderId).StopLossOffset);

        Assert.True(fixture.Client.CancelOrder(new CancelOrderRequest("2002", LmaxFixture.GbpUsd, "2001"), "2002", out string error), error);
        Assert.DoesNotContain("2001", fixture.Broker.WorkingOrders);
    }

    [Fact]
    public void VendorOffersTheOrderTypesPlaceOrderCompares()
    {
        // Job: the vendor's order types (GetAllowedOrderTypes, the vendor itself stays behind its guard) carry the ids PlaceOrder maps to market, limit and stop specifications.
        var types = LMAXVendor.OrderTypePatterns.Allowed();
        Assert.Equal(new[] { (a.w.낝(), OrderTypeBehavior.Market), (a.w.낕(), OrderTypeBehavior.Limit), (a.w.낢(), OrderTypeBehavior.Stop) }, types.Select(t => (t.Id, t.Behavior)));
        Assert.All(types, t => Assert.Equal(new[] { TradingPlatform.BusinessLayer.TimeInForce.Day, TradingPlatform.BusinessLayer.TimeInForce.GTC, TradingPlatform.BusinessLayer.TimeInForce.IOC, TradingPlatform.BusinessLayer.TimeInForce.FOK }, t.AllowedTifs));
    }

    [Fact]
    public void RejectedInstructions_GiveTheBrokersReason()
    {
        Assert.False(fixture.Client.PlaceOrder(new MarketOrderSpecification("3001", 9999, 1m, TimeInForce.ImmediateOrCancel, null, null), out string error));
        Assert.Equal("INSTRUMENT_NOT_FOUND", error);

        Assert.False(fixture.Client.CancelOrder(new CancelOrderRequest("3002", LmaxFixture.EurUsd, "no-such-order"), "3002", out error));
        Assert.Equal("ORDER_NOT_FOUND", error);
    }
}
