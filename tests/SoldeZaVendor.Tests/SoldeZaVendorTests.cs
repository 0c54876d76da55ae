using TradingPlatform.BusinessLayer;

namespace SoldeZaVendor.Tests;

[Collection(SoldeZaCollection.Name)]
public sealed class SoldeZaVendorTests
{
    private readonly SoldeZaFixture fixture;

    public SoldeZaVendorTests(SoldeZaFixture fixture)
    {
        this.fixture = fixture;
    }

    [Fact]
    public void ConnectsAndDisconnects()
    {
        var connection = SoldeZaFixture.CreateConnection(SoldeZaFixture.User, SoldeZaFixture.Password);
        Assert.True(connection.Connect().Success);
        Assert.Equal(ConnectionState.Connected, connection.State);
        connection.Disconnect();
        Assert.Equal(ConnectionState.Disconnected, connection.State);
    }

    [Fact]
    public void ListsSymbols_AndLooksThemUp()
    {
        var ids = fixture.Connection.BusinessObjects.Symbols.Select(s => s.Id).ToArray();
        Assert.Equal(new[] { "BTCEUR", "ETHEUR" }, ids.OrderBy(id => id));

        var symbol = Core.Instance.GetSymbol(new GetSymbolRequestParameters { SymbolId = "ETHEUR" }, fixture.Connection.Id);
        Assert.Equal(("ETH", "EUR"), (symbol.Product.Id, symbol.QuotingCurrency.Id));
        Assert.Equal("Ether / Euro", symbol.Description);
    }

    [Fact]
    public void SubscribedSymbol_GetsQuotesAndTrades()
    {
        var symbol = fixture.Connection.BusinessObjects.GetSymbol("ETHEUR");
        var quotes = new List<Quote>();
        var trades = new List<Last>();
        QuoteHandler onQuote = (_, q) => { lock (quotes) quotes.Add(q); };
        LastHandler onLast = (_, l) => { lock (trades) trades.Add(l); };
        symbol.NewQuote += onQuote;
        symbol.NewLast += onLast;
        try
        {
            // The vendor's stream carries the ticks of every pair; its trades are polled.
            Assert.True(SpinWait.SpinUntil(() => fixture.Server.OpenStreams > 0, 60000));
            fixture.Server.PublishTick("ETHEUR", 2010, 2012);
            fixture.Server.AddTrade("ETHEUR", 2011, 3, DateTime.UtcNow.AddSeconds(1));
            Assert.True(SpinWait.SpinUntil(() => { lock (quotes) lock (trades) return quotes.Count > 0 && trades.Count > 0; }, 60000));

            Assert.Equal((2010d, 2012d), (quotes[^1].Bid, quotes[^1].Ask));
            Assert.Equal((2011d, 3d), (trades[0].Price, trades[0].Size));
        }
        finally
        {
            symbol.NewQuote -= onQuote;
            symbol.NewLast -= onLast;
        }
    }

    [Fact]
    public void LoadsMinuteBars()
    {
        var symbol = fixture.Connection.BusinessObjects.GetSymbol("BTCEUR");
        var from = SoldeZaFixture.HistoryStart;

        var bars = symbol.GetHistory(Period.MIN1, from, from.AddMinutes(5)).Cast<HistoryItemBar>().ToArray();

        // the server's bars are made of its trades: two in the first minute, one in the third; a minute without
        // trades is a bar of no volume at the last price
        Assert.Equal(Enumerable.Range(0, 5).Select(i => from.AddMinutes(i)), bars.Select(b => b.TimeLeft));
        Assert.Equal((40000d, 40100d, 40000d, 40100d, 0.75), (bars[0].Open, bars[0].High, bars[0].Low, bars[0].Close, bars[0].Volume));
        Assert.Equal((40100d, 0d), (bars[1].Close, bars[1].Volume));
        Assert.Equal((39900d, 1d), (bars[2].Close, bars[2].Volume));
    }

    [Fact]
    public void Account_PlacesAndCancelsLimitOrder()
    {
        var account = Assert.Single(fixture.Connection.BusinessObjects.Accounts);
        Assert.Equal(SoldeZaFixture.User, account.Id);
        var symbol = fixture.Connection.BusinessObjects.GetSymbol("BTCEUR");
        Assert.Contains(fixture.Connection.OrderTypes, t => t.Id == OrderType.Limit);

        var placed = Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
        {
            Symbol = symbol,
            Account = account,
            Side = Side.Buy,
            OrderTypeId = OrderType.Limit,
            Price = 40500,
            Quantity = 0.2,
            TimeInForce = TimeInForce.GTC
        });
        Assert.True(placed.Status == TradingOperationResultStatus.Success, placed.Message);
        Assert.True(SpinWait.SpinUntil(() => Core.Instance.GetOrderById(placed.OrderId) != null, 60000));
        var order = Core.Instance.GetOrderById(placed.OrderId);
        Assert.Equal((Side.Buy, 40500d, 0.2), (order.Side, order.Price, order.TotalQuantity));

        var cancelled = Core.Instance.CancelOrder(new CancelOrderRequestParameters { Order = order });
        Assert.Equal(TradingOperationResultStatus.Success, cancelled.Status);
        Assert.True(SpinWait.SpinUntil(() => Core.Instance.GetOrderById(placed.OrderId) == null, 60000));
    }

    [Fact]
    public void MarketOrder_FillsAtTheAsk_GivingItsTradeAndOrderHistory()
    {
        var account = Assert.Single(fixture.Connection.BusinessObjects.Accounts);
        var symbol = fixture.Connection.BusinessObjects.GetSymbol("BTCEUR");
        var trades = new List<Trade>();
        var history = new List<OrderHistory>();
        Action<Trade> onTrade = t => { lock (trades) trades.Add(t); };
        Action<OrderHistory> onHistory = h => { lock (history) history.Add(h); };
        QuoteHandler onQuote = (_, _) => { };
        Core.Instance.TradeAdded += onTrade;
        Core.Instance.OrdersHistoryAdded += onHistory;
        symbol.NewQuote += onQuote;
        try
        {
            // a market buy is sent at the ask, which comes with the symbol's quotes
            Assert.True(SpinWait.SpinUntil(() => symbol.Ask == 41010, 60000));
            var placed = Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
            {
                Symbol = symbol, Account = account, Side = Side.Buy, OrderTypeId = OrderType.Market, Quantity = 0.1, TimeInForce = TimeInForce.GTC
            });
            Assert.True(placed.Status == TradingOperationResultStatus.Success, placed.Message);

            Assert.True(SpinWait.SpinUntil(() => { lock (trades) lock (history) return trades.Any(t => t.OrderId == placed.OrderId) && history.Any(h => h.Id == placed.OrderId); }, 60000));
            var trade = trades.Single(t => t.OrderId == placed.OrderId);
            Assert.Equal((Side.Buy, 41010d, 0.1), (trade.Side, trade.Price, trade.Quantity));
            Assert.Equal(OrderStatus.Filled, history.Single(h => h.Id == placed.OrderId).Status);
            Assert.True(SpinWait.SpinUntil(() => Core.Instance.GetOrderById(placed.OrderId) == null, 60000));
        }
        finally
        {
            Core.Instance.TradeAdded -= onTrade;
            Core.Instance.OrdersHistoryAdded -= onHistory;
            symbol.NewQuote -= onQuote;
        }
    }
}
