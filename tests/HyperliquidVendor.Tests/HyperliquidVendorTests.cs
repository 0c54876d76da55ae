using TradingPlatform.BusinessLayer;

namespace HyperliquidVendor.Tests;

[Collection(HyperliquidCollection.Name)]
public sealed class HyperliquidVendorTests
{
    private readonly HyperliquidFixture fixture;

    public HyperliquidVendorTests(HyperliquidFixture fixture)
    {
        this.fixture = fixture;
    }

    [Fact]
    public void InfoMode_ConnectsAndListsPerpetualAndSpotSymbols()
    {
        Assert.Equal(ConnectionState.Connected, fixture.Connection.State);
        var symbols = fixture.Connection.BusinessObjects.Symbols;
        var btc = symbols.Single(s => s.Id == "BTC");
        Assert.Equal(SymbolType.Swap, btc.SymbolType);
        Assert.Equal((0.00001, 0.00001), (Math.Round(btc.MinLot, 10), Math.Round(btc.LotStep, 10)));
        var purr = symbols.Single(s => s.Id == "PURR/USDC");
        Assert.Equal(SymbolType.Crypto, purr.SymbolType);
        Assert.Equal("PURR/USDC", purr.Name);

        var found = Core.Instance.SearchSymbols(new SearchSymbolsRequestParameters { ConnectionId = fixture.Connection.Id, FilterName = "eth" });
        Assert.Equal(new[] { "ETH" }, found.Select(s => s.Id).ToArray());
    }

    [Fact]
    public void SubscribedSymbolReceivesQuotesBookAndTradesOverTheStream()
    {
        var eth = fixture.Connection.BusinessObjects.GetSymbol("ETH");
        Quote quote = null;
        Last last = null;
        DOMQuote dom = null;
        QuoteHandler onQuote = (_, q) => quote = q;
        LastHandler onLast = (_, l) => last = l;
        Level2Handler onLevel2 = (_, _, d) => dom ??= d;
        eth.NewQuote += onQuote;
        eth.NewLast += onLast;
        eth.NewLevel2 += onLevel2;
        try
        {
            HyperliquidFixture.WaitFor(() => fixture.Server.IsSubscribed("l2Book", "ETH") && fixture.Server.IsSubscribed("trades", "ETH"), "the subscriptions");
            var now = DateTime.UtcNow;
            fixture.Server.PublishBook("ETH", now, new[] { (1999.5, 3d, 2), (1999d, 5d, 1) }, new[] { (2000.5, 4d, 1) });
            fixture.Server.PublishTrade("ETH", 2000.25, 1.5, false, now);
            HyperliquidFixture.WaitFor(() => quote != null && last != null && dom != null, "the quote, the book and the trade");

            Assert.Equal((1999.5, 3d, 2000.5, 4d), (quote.Bid, quote.BidSize, quote.Ask, quote.AskSize));
            Assert.Equal((2000.25, 1.5, AggressorFlag.Sell), (last.Price, last.Size, last.AggressorFlag));
            Assert.Equal(new[] { 1999.5, 1999d }, dom.Bids.Select(b => b.Price).ToArray());
            Assert.Equal(2, dom.Bids[0].NumberOrders);
        }
        finally
        {
            eth.NewQuote -= onQuote;
            eth.NewLast -= onLast;
            eth.NewLevel2 -= onLevel2;
        }
    }

    [Fact]
    public void LoadsMinuteCandlesOfTheRequestedRange()
    {
        var btc = fixture.Connection.BusinessObjects.GetSymbol("BTC");
        var bars = btc.GetHistory(Period.MIN1, HyperliquidFixture.HistoryStart, HyperliquidFixture.HistoryStart.AddMinutes(5)).Cast<HistoryItemBar>().ToArray();

        Assert.Equal(2, bars.Length);
        Assert.Equal(HyperliquidFixture.HistoryStart, bars[0].TimeLeft);
        Assert.Equal((84000d, 84100d, 83900d, 84050d, 12.5), (bars[0].Open, bars[0].High, bars[0].Low, bars[0].Close, bars[0].Volume));
        Assert.Equal(84150d, bars[1].Close);
    }

    [Fact]
    public void TradingMode_ReadsTheAccount_PlacesAndCancelsASignedOrder()
    {
        var connection = BehindGuardHyperliquidVendor.CreateConnection(fixture.Server.RestUrl, fixture.Server.StreamUrl, HyperliquidFixture.Wallet, HyperliquidFixture.SecretKey);
        Assert.True(connection.Connect().Success);
        try
        {
            var account = connection.BusinessObjects.Accounts.Single();
            Assert.Equal((HyperliquidFixture.Wallet, 2500d), (account.Id, account.Balance));
            var position = Core.Instance.GetPositionById("ETH", connection.Id);
            Assert.Equal((Side.Sell, 1.5, 1990d), (position.Side, position.Quantity, position.OpenPrice));

            var btc = connection.BusinessObjects.GetSymbol("BTC");
            var placed = Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
            {
                Symbol = btc, Account = account, Side = Side.Buy, OrderTypeId = OrderType.Limit, Price = 80000, Quantity = 0.01, TimeInForce = TimeInForce.GTC
            });
            Assert.Equal(TradingOperationResultStatus.Success, placed.Status);
            Assert.Equal(1, fixture.Server.OrderCount);
            HyperliquidFixture.WaitFor(() => Core.Instance.GetOrderById(placed.OrderId, connection.Id) != null, "the order");
            var order = Core.Instance.GetOrderById(placed.OrderId, connection.Id);
            Assert.Equal((80000d, 0.01, Side.Buy), (order.Price, order.TotalQuantity, order.Side));

            var cancelled = Core.Instance.CancelOrder(new CancelOrderRequestParameters { Order = order });
            Assert.Equal(TradingOperationResultStatus.Success, cancelled.Status);
            Assert.Equal(0, fixture.Server.OrderCount);
            HyperliquidFixture.WaitFor(() => Core.Instance.GetOrderById(placed.OrderId, connection.Id) == null, "the order to leave");
        }
        finally
        {
            connection.Disconnect();
        }
    }

    [Fact]
    public void TradingMode_ActionSignedWithAnotherKeyIsRefusedByTheExchange()
    {
        var otherKey = "0x" + new string('1', 64);
        var connection = BehindGuardHyperliquidVendor.CreateConnection(fixture.Server.RestUrl, fixture.Server.StreamUrl, HyperliquidFixture.Wallet, otherKey);
        Assert.True(connection.Connect().Success);
        try
        {
            var placed = Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
            {
                Symbol = connection.BusinessObjects.GetSymbol("BTC"), Account = connection.BusinessObjects.Accounts.Single(), Side = Side.Sell,
                OrderTypeId = OrderType.Limit, Price = 90000, Quantity = 0.01, TimeInForce = TimeInForce.GTC
            });
            Assert.Equal(TradingOperationResultStatus.Failure, placed.Status);
            Assert.Contains("does not exist", placed.Message);
        }
        finally
        {
            connection.Disconnect();
        }
    }
}
