using System.Collections.Concurrent;
using HuobiGlobalFullVendor;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace HuobiVendor.Tests;

public sealed partial class HuobiVendorTests : IClassFixture<HuobiFixture>
{
    private readonly HuobiFixture fixture;

    public HuobiVendorTests(HuobiFixture fixture) => this.fixture = fixture;

    private static bool WaitFor(Func<bool> condition)
    {
        var until = DateTime.UtcNow.AddSeconds(60);
        while (DateTime.UtcNow < until)
        {
            if (condition())
                return true;
            Thread.Sleep(50);
        }
        return false;
    }

    [Fact]
    public void SimpleMode_ConnectsAllMarkets_AndListsTheirSymbols()
    {
        var vendor = HuobiFixture.BuildSimple();
        Assert.True(HuobiFixture.Connect(vendor).Success);
        try
        {
            var symbols = vendor.GetSymbols(CancellationToken.None).ToDictionary(s => s.Id);
            Assert.Equal(new[] { "BTC-USD", "BTC-USDT", "BTC240628", "BTC240927", "btcusdt" }, symbols.Keys.OrderBy(k => k, StringComparer.Ordinal));
            Assert.Equal(SymbolType.Crypto, symbols["btcusdt"].SymbolType);
            Assert.Equal(0.01, symbols["btcusdt"].TickSize, 10);
            Assert.Equal(SymbolType.Futures, symbols["BTC240628"].SymbolType);
            Assert.Equal(new DateTime(2024, 6, 28, 8, 0, 0), symbols["BTC240628"].ExpirationDate);
            Assert.Equal("USDT", symbols["BTC-USDT"].QuotingCurrencyAssetID);
            Assert.Equal("BTC", symbols["BTC-USD"].QuotingCurrencyAssetID);
            Assert.Equal(new[] { "BTC", "USDT" }, vendor.GetAssets(CancellationToken.None).Select(a => a.Id).OrderBy(a => a));
        }
        finally
        {
            vendor.Disconnect();
        }
    }

    [Fact]
    public void Stream_QuotesAndTrades_OfSpotAndSwap()
    {
        var vendor = HuobiFixture.BuildSimple();
        var messages = new ConcurrentQueue<Message>();
        vendor.NewMessage += (_, e) => messages.Enqueue(e.Message);
        Assert.True(HuobiFixture.Connect(vendor).Success);
        try
        {
            vendor.SubscribeSymbol(new SubscribeQuotesParameters("btcusdt", SubscribeQuoteType.Quote));
            vendor.SubscribeSymbol(new SubscribeQuotesParameters("BTC-USDT", SubscribeQuoteType.Last));
            Assert.Equal(1, fixture.Server.PublishBbo("btcusdt", 100.5, 2, 100.7, 3));
            Assert.Equal(1, fixture.Server.PublishTrade("BTC-USDT", 101.2, 4, "sell"));

            Assert.True(WaitFor(() => messages.OfType<Quote>().Any() && messages.OfType<Last>().Any()));
            var quote = messages.OfType<Quote>().Single();
            Assert.Equal(("btcusdt", 100.5, 2d, 100.7, 3d), (quote.SymbolId, quote.Bid, quote.BidSize, quote.Ask, quote.AskSize));
            var last = messages.OfType<Last>().Single();
            Assert.Equal(("BTC-USDT", 101.2, 4d, AggressorFlag.Sell), (last.SymbolId, last.Price, last.Size, last.AggressorFlag));
            Assert.True(fixture.Server.Pongs > 0);

            vendor.UnSubscribeSymbol(new SubscribeQuotesParameters("btcusdt", SubscribeQuoteType.Quote));
            Assert.Equal(0, fixture.Server.PublishBbo("btcusdt", 100.6, 2, 100.8, 3));
        }
        finally
        {
            vendor.Disconnect();
        }
    }

    // Fault: the futures market's stream has the spot path (/ws), so a contract's bbo went out in the spot shape and
    // the futures connector (reading "ts" and [price, size] pairs) pushed no quote. (A contract no other test trades:
    // the bbo stays held, and a market order would fill against it.)
    [Fact]
    public void FuturesQuote_ReachesTheCoresSymbol()
    {
        fixture.Server.SignatureSeparator = Separator;
        var connection = BehindGuardHuobiVendor.CreateConnection();
        Assert.True(connection.Connect().Success);
        var symbol = connection.BusinessObjects.GetSymbol("BTC240927");
        QuoteHandler onQuote = (_, _) => { };
        symbol.NewQuote += onQuote;
        try
        {
            Assert.True(WaitFor(() => fixture.Server.PublishBbo("BTC240927", 99.5, 7, 100.5, 8) == 1 && symbol.Bid == 99.5 && symbol.Ask == 100.5));
        }
        finally
        {
            symbol.NewQuote -= onQuote;
            connection.Disconnect();
        }
    }

    [Theory]
    [InlineData("btcusdt")]
    [InlineData("BTC-USDT")]
    public void History_MinuteBars_OfTheRange(string symbol)
    {
        var vendor = HuobiFixture.BuildSimple();
        Assert.True(HuobiFixture.Connect(vendor).Success);
        try
        {
            var bars = vendor.LoadHistory(new HistoryRequestParameters
            {
                SymbolId = symbol,
                Aggregation = new HistoryAggregationTime(Period.MIN1),
                FromTime = HuobiFixture.Start,
                ToTime = HuobiFixture.Start.AddMinutes(3),
                CancellationToken = CancellationToken.None
            }).Cast<HistoryItemBar>().ToList();

            // Two minutes hold trades in the range; the trade at 4:10 lies after it.
            Assert.Equal(new[] { HuobiFixture.Start, HuobiFixture.Start.AddMinutes(1) }, bars.Select(b => new DateTime(b.TicksLeft, DateTimeKind.Utc)));
            Assert.Equal((100d, 104d, 100d, 104d), (bars[0].Open, bars[0].High, bars[0].Low, bars[0].Close));
            Assert.Equal(101d, bars[1].Close);
        }
        finally
        {
            vendor.Disconnect();
        }
    }

    [Fact]
    public void AdvancedMode_SignedPlaceAndCancel_OfASpotLimitOrder()
    {
        // The part's signer joins method, host, path and query with its hidden separator (a marker here); the server
        // is told that separator, as the exchange would need the real one.
        fixture.Server.SignatureSeparator = global::HuobiGlobalVendor.ProtectedStrings.SignatureSeparator();
        var vendor = HuobiFixture.BuildAdvanced();
        var messages = new ConcurrentQueue<Message>();
        vendor.NewMessage += (_, e) => messages.Enqueue(e.Message);
        Assert.True(HuobiFixture.Connect(vendor).Success);
        try
        {
            Assert.Equal(fixture.Server.AccountId.ToString(), vendor.GetAccounts(CancellationToken.None).First().AccountId);
            var before = fixture.Server.Balance("usdt", "trade");
            // A limit order's wire type comes from the part's place request, which has none for IOC: refused, nothing frozen.
            Assert.Equal(TradingOperationResultStatus.Failure, vendor.PlaceOrder(new PlaceOrderRequestParameters
            {
                SymbolId = "btcusdt", Side = Side.Buy, OrderTypeId = OrderType.Limit, Price = 95, Quantity = 2, TimeInForce = TimeInForce.IOC, CancellationToken = CancellationToken.None
            }).Status);
            Assert.Equal(0, fixture.Server.Balance("usdt", "frozen"));
            var placed = vendor.PlaceOrder(new PlaceOrderRequestParameters
            {
                SymbolId = "btcusdt", Side = Side.Buy, OrderTypeId = OrderType.Limit, Price = 95, Quantity = 2, TimeInForce = TimeInForce.GTC, CancellationToken = CancellationToken.None
            });
            Assert.Equal(TradingOperationResultStatus.Success, placed.Status);
            Assert.Equal(190, fixture.Server.Balance("usdt", "frozen"));
            Assert.Equal(placed.OrderId, messages.OfType<MessageOpenOrder>().Single().OrderId);
            var pending = vendor.GetPendingOrders(CancellationToken.None).Single();
            Assert.Equal((placed.OrderId, Side.Buy, 95d, 2d), (pending.OrderId, pending.Side, pending.Price, pending.TotalQuantity));
            var usdt = vendor.GetCryptoAssetBalances(CancellationToken.None).Single(b => b.AssetId == "USDT");
            Assert.Equal((before - 190, 190d), (usdt.AvailableBalance, usdt.ReservedBalance));

            var cancelled = vendor.CancelOrder(new CancelOrderRequestParameters { OrderId = placed.OrderId, CancellationToken = CancellationToken.None });
            Assert.Equal(TradingOperationResultStatus.Success, cancelled.Status);
            Assert.Equal("canceled", (string)fixture.Server.Order(long.Parse(placed.OrderId))["state"]);
            Assert.Equal(before, fixture.Server.Balance("usdt", "trade"));
        }
        finally
        {
            vendor.Disconnect();
        }
    }

    [Fact]
    public void TradesHistory_HoldsAMarketOrdersFill_WhenTheOptionIsOn()
    {
        fixture.Server.SignatureSeparator = global::HuobiGlobalVendor.ProtectedStrings.SignatureSeparator();
        var vendor = HuobiFixture.BuildAdvanced(options: new ConnectionOptions { LoadUserTradesHistory = true });
        Assert.True(HuobiFixture.Connect(vendor).Success);
        try
        {
            var from = DateTime.UtcNow.AddMinutes(-1);
            fixture.Server.SetBalance("btc", 1);
            fixture.Server.PublishBbo("btcusdt", 99, 5, 99.5, 5);
            var placed = vendor.PlaceOrder(new PlaceOrderRequestParameters
            {
                SymbolId = "btcusdt", Side = Side.Sell, OrderTypeId = OrderType.Market, Quantity = 1, TimeInForce = TimeInForce.GTC, CancellationToken = CancellationToken.None
            });
            Assert.Equal(TradingOperationResultStatus.Success, placed.Status);

            var trade = vendor.GetTrades(new TradesHistoryRequestParameters { From = from, To = DateTime.UtcNow.AddMinutes(1) }).Single(t => t.OrderId == placed.OrderId);
            // The market sell filled at the pair's best bid (99).
            Assert.Equal((placed.OrderId, "btcusdt", Side.Sell, OrderType.Market, 99d, 1d), (trade.OrderId, trade.SymbolId, trade.Side, trade.OrderTypeId, trade.Price, trade.Quantity));
        }
        finally
        {
            vendor.Disconnect();
        }
    }

    [Fact]
    public void AdvancedMode_RefusedByTheExchangesOwnSignatureCheck()
    {
        // With the exchange's own separator the server checks the part's signatures as the exchange does: the part's
        // separator is a hidden string (a marker), so sign-in to the account fails.
        fixture.Server.SignatureSeparator = "\n";
        var vendor = HuobiFixture.BuildAdvanced();
        var result = HuobiFixture.Connect(vendor);
        Assert.False(result.Success);
        Assert.Equal("Signature not valid", result.Message);
    }

    [Fact]
    public void PlaceOrder_WithoutFunds_CarriesTheExchangesError()
    {
        fixture.Server.SignatureSeparator = global::HuobiGlobalVendor.ProtectedStrings.SignatureSeparator();
        var vendor = HuobiFixture.BuildAdvanced();
        Assert.True(HuobiFixture.Connect(vendor).Success);
        try
        {
            var placed = vendor.PlaceOrder(new PlaceOrderRequestParameters
            {
                SymbolId = "btcusdt", Side = Side.Buy, OrderTypeId = OrderType.Limit, Price = 100, Quantity = 50, TimeInForce = TimeInForce.GTC, CancellationToken = CancellationToken.None
            });
            Assert.Equal(TradingOperationResultStatus.Failure, placed.Status);
            Assert.Equal("trade account balance is not enough", placed.Message);
        }
        finally
        {
            vendor.Disconnect();
        }
    }
}
