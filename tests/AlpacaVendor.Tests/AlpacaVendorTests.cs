using TradingPlatform.BusinessLayer;

namespace AlpacaVendor.Tests;

[Collection(AlpacaCollection.Name)]
public sealed class AlpacaVendorTests
{
    private readonly AlpacaFixture fixture;

    public AlpacaVendorTests(AlpacaFixture fixture)
    {
        this.fixture = fixture;
    }

    [Fact]
    public void Connects_ListsSymbolsAndTheAccount_WrongSecretRefused()
    {
        var aapl = fixture.Symbol(fixture.Aapl);
        Assert.Equal(("AAPL", "Apple Inc. Common Stock", SymbolType.Equities), (aapl.Name, aapl.Description, aapl.SymbolType));
        Assert.Equal(5, fixture.Connection.BusinessObjects.Symbols.Length);

        var account = fixture.Connection.BusinessObjects.GetAccount(fixture.Server.AccountId.ToString());
        Assert.Equal((double)fixture.Server.Cash, account.Balance);

        var refused = fixture.CreateConnection("wrong-secret").Connect();
        Assert.False(refused.Success);
        Assert.Contains("request is not authorized", refused.Message);
    }

    [Fact]
    public void SubscribedSymbolReceivesTheLatestQuoteThenStreamedQuotesAndTrades()
    {
        var aapl = fixture.Symbol(fixture.Aapl);
        var quotes = new List<Quote>();
        var lasts = new List<Last>();
        QuoteHandler onQuote = (_, q) => { lock (quotes) quotes.Add(q); };
        LastHandler onLast = (_, l) => { lock (lasts) lasts.Add(l); };
        aapl.NewQuote += onQuote;
        aapl.NewLast += onLast;
        try
        {
            AlpacaFixture.WaitFor(() => { lock (quotes) return fixture.Server.IsSubscribed("quotes", "AAPL") && fixture.Server.IsSubscribed("trades", "AAPL") && quotes.Count > 0; }, "the subscriptions and the latest quote");
            Assert.Equal((170.00, 200d, 170.30, 300d), (quotes[0].Bid, quotes[0].BidSize, quotes[0].Ask, quotes[0].AskSize));

            fixture.Server.PushQuote("AAPL", DateTime.UtcNow, 170.05m, 100, 170.25m, 150);
            fixture.Server.PushTrade("AAPL", DateTime.UtcNow, 170.15m, 25);
            AlpacaFixture.WaitFor(() => { lock (lasts) return aapl.Bid == 170.05 && lasts.Any(l => l.Price == 170.15); }, "the streamed quote and trade");
            Assert.Equal(25d, lasts.Last().Size);
        }
        finally
        {
            aapl.NewQuote -= onQuote;
            aapl.NewLast -= onLast;
        }
    }

    [Fact]
    public void LoadsMinuteBarsAndTicks()
    {
        var aapl = fixture.Symbol(fixture.Aapl);
        var from = AlpacaFixture.HistoryStart;

        var bars = aapl.GetHistory(Period.MIN1, from, from.AddMinutes(3)).Cast<HistoryItemBar>().ToArray();
        Assert.Equal(3, bars.Length);
        Assert.Equal((from, 170.10, 170.50, 170.10, 170.50, 150d), (bars[0].TimeLeft, bars[0].Open, bars[0].High, bars[0].Low, bars[0].Close, bars[0].Volume));
        Assert.Equal((from.AddMinutes(2), 170.20), (bars[2].TimeLeft, bars[2].Close));

        var ticks = aapl.GetHistory(new HistoryRequestParameters
        {
            Symbol = aapl,
            Aggregation = new HistoryAggregationTick(HistoryType.Last),
            FromTime = from,
            ToTime = from.AddMinutes(2)
        }).Cast<HistoryItemLast>().ToArray();
        Assert.Equal(new[] { 170.10, 170.50, 169.90 }, ticks.Select(t => t.Price).ToArray());
        Assert.Equal(from.AddSeconds(40), ticks[1].TimeLeft);
        Assert.True(fixture.Server.Requests.ContainsKey("/v2/stocks/bars") && fixture.Server.Requests.ContainsKey("/v2/stocks/trades"));
    }

    [Fact]
    public void PlacesAndCancelsALimitOrderWithItsLimitPrice()
    {
        // the vendor's limit id (a hidden string, so a marker) sends the limit price, not a stop price (once swapped)
        var id = PlaceLimitBuy(fixture.Symbol(fixture.Msft), 395.5, 3);
        var sent = fixture.Server.Orders.Single(o => (string)o["id"] == id);
        Assert.Equal(("limit", "395.5", null, "3"), ((string)sent["type"], (string)sent["limit_price"], (string)sent["stop_price"], (string)sent["qty"]));
        var order = Core.Instance.GetOrderById(id, fixture.Connection.Id);
        Assert.Equal((395.5, 3d, Side.Buy), (order.Price, order.TotalQuantity, order.Side));

        var cancelled = Core.Instance.CancelOrder(new CancelOrderRequestParameters { Order = order });
        Assert.Equal(TradingOperationResultStatus.Success, cancelled.Status);
        AlpacaFixture.WaitFor(() => Core.Instance.GetOrderById(id, fixture.Connection.Id) == null, "the order to leave");
        Assert.Equal("canceled", (string)fixture.Server.Orders.Single(o => (string)o["id"] == id)["status"]);

        // a second cancel is refused with the server's message
        var again = Core.Instance.CancelOrder(new CancelOrderRequestParameters { Order = order });
        Assert.Equal(TradingOperationResultStatus.Failure, again.Status);
        Assert.Contains("canceled", again.Message);
    }

    [Fact]
    public void FilledMarketOrderBecomesATradeAndAPosition_ClosingItFlattens()
    {
        fixture.Server.SetQuote("AAPL", AlpacaFixture.HistoryStart.AddMinutes(3), 170.00m, 200, 170.30m, 300);
        Assert.Equal(TradingOperationResultStatus.Success, PlaceMarket(fixture.Symbol(fixture.Aapl), Side.Buy, 10).Status);
        var id = (string)fixture.Server.Orders.Single(o => (string)o["symbol"] == "AAPL" && (string)o["side"] == "buy")["id"];
        var positionId = fixture.Aapl.ToString();
        AlpacaFixture.WaitFor(() => fixture.Connection.BusinessObjects.Trades.Any(t => t.OrderId == id)
            && Core.Instance.GetPositionById(positionId, fixture.Connection.Id) != null, "the trade and the position");

        var trade = fixture.Connection.BusinessObjects.Trades.Single(t => t.OrderId == id);
        Assert.Equal((170.30, 10d, Side.Buy), (trade.Price, trade.Quantity, trade.Side));
        var position = Core.Instance.GetPositionById(positionId, fixture.Connection.Id);
        Assert.Equal((Side.Buy, 10d, 170.30), (position.Side, position.Quantity, position.OpenPrice));
        // the account is read again after each update
        AlpacaFixture.WaitFor(() => fixture.Connection.BusinessObjects.GetAccount(fixture.Server.AccountId.ToString()).Balance == (double)fixture.Server.Cash, "the account update");

        var closed = Core.Instance.ClosePosition(new ClosePositionRequestParameters { Position = position });
        Assert.Equal(TradingOperationResultStatus.Success, closed.Status);
        AlpacaFixture.WaitFor(() => Core.Instance.GetPositionById(positionId, fixture.Connection.Id) == null, "the position to close");
        Assert.Equal(0, fixture.Server.PositionQuantity("AAPL"));
    }

    [Fact]
    public void PartialFillsLeaveTheOrdersRemainingQuantity()
    {
        var id = PlaceLimitBuy(fixture.Symbol(fixture.Nvda), 900, 10);
        fixture.Server.Fill(Guid.Parse(id), 900m, 3);
        fixture.Server.Fill(Guid.Parse(id), 900m, 2);
        AlpacaFixture.WaitFor(() => fixture.Connection.BusinessObjects.Trades.Count(t => t.OrderId == id) == 2, "the two fills");

        // 10 less the 5 filled (the order's total once was reduced by the cumulative fill each time, leaving 2)
        Assert.Equal(5d, Core.Instance.GetOrderById(id, fixture.Connection.Id).TotalQuantity);
    }

    [Fact]
    public void BuyingBackAShortGivesTheTradeTheShortsGain()
    {
        var tsla = fixture.Symbol(fixture.Tsla);
        var positionId = fixture.Tsla.ToString();
        fixture.Server.AddTrade("TSLA", DateTime.UtcNow, 200m, 1);
        Assert.Equal(TradingOperationResultStatus.Success, PlaceMarket(tsla, Side.Sell, 4).Status);
        AlpacaFixture.WaitFor(() => Core.Instance.GetPositionById(positionId, fixture.Connection.Id) != null, "the short position");
        Assert.Equal(Side.Sell, Core.Instance.GetPositionById(positionId, fixture.Connection.Id).Side);

        fixture.Server.AddTrade("TSLA", DateTime.UtcNow.AddSeconds(1), 190m, 1);
        Assert.Equal(TradingOperationResultStatus.Success, PlaceMarket(tsla, Side.Buy, 4).Status);
        AlpacaFixture.WaitFor(() => fixture.Connection.BusinessObjects.Trades.Any(t => t.Side == Side.Buy && t.Symbol == tsla)
            && Core.Instance.GetPositionById(positionId, fixture.Connection.Id) == null, "the closing trade");

        // sold at 200, bought back at 190: +40 (it once came out as -40, the long's formula)
        var closing = fixture.Connection.BusinessObjects.Trades.Single(t => t.Side == Side.Buy && t.Symbol == tsla);
        Assert.Equal(40d, closing.GrossPnl.Value);
    }

    [Fact]
    public void MarketAndCrossingLimitOrdersFillAtOnceAtTheQuote()
    {
        // MSFT's last trade is 400; with a quote published a market buy takes the ask and a limit sell at the bid fills
        var msft = fixture.Symbol(fixture.Msft);
        var positionId = fixture.Msft.ToString();
        fixture.Server.SetQuote("MSFT", DateTime.UtcNow, 400.5m, 100, 401m, 100);
        Assert.Equal(TradingOperationResultStatus.Success, PlaceMarket(msft, Side.Buy, 2).Status);
        AlpacaFixture.WaitFor(() => Core.Instance.GetPositionById(positionId, fixture.Connection.Id) != null, "the long position");
        Assert.Equal(401d, Core.Instance.GetPositionById(positionId, fixture.Connection.Id).OpenPrice);

        var placed = Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
        {
            Symbol = msft, Account = fixture.Connection.BusinessObjects.Accounts.Single(), Side = Side.Sell, OrderTypeId = a.g.넁(), Price = 400, Quantity = 2, TimeInForce = TimeInForce.Day
        });
        Assert.Equal(TradingOperationResultStatus.Success, placed.Status);
        AlpacaFixture.WaitFor(() => Core.Instance.GetPositionById(positionId, fixture.Connection.Id) == null
            && fixture.Connection.BusinessObjects.Trades.Any(t => t.Symbol == msft && t.Side == Side.Sell), "the limit sell to fill");
        Assert.Equal(400.5d, fixture.Connection.BusinessObjects.Trades.Last(t => t.Symbol == msft && t.Side == Side.Sell).Price);
    }

    [Fact]
    public void OrderForAnUntradableSymbolIsRefusedWithTheServersMessage()
    {
        var result = PlaceMarket(fixture.Symbol(fixture.Xyz), Side.Buy, 1);
        Assert.Equal(TradingOperationResultStatus.Failure, result.Status);
        Assert.Contains("asset \"XYZ\" is not tradable", result.Message);
    }

    [Fact]
    public void ListedLimitTypeIdPlacesALimitOrderThatComesBackWithThatType()
    {
        // the order entry's limit type (its id was plain while the vendor compares the hidden one) places a limit with its price
        var limit = fixture.Connection.OrderTypes.Single(t => t.Behavior == OrderTypeBehavior.Limit);
        var symbol = fixture.Symbol(fixture.Msft);
        var placed = Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
        {
            Symbol = symbol, Account = fixture.Connection.BusinessObjects.Accounts.Single(), Side = Side.Buy, OrderTypeId = limit.Id, Price = 390, Quantity = 1, TimeInForce = TimeInForce.Day
        });
        Assert.Equal(TradingOperationResultStatus.Success, placed.Status);
        var sent = fixture.Server.Orders.Last(o => (string)o["symbol"] == symbol.Name);
        Assert.Equal(("limit", "390"), ((string)sent["type"], (string)sent["limit_price"]));
        AlpacaFixture.WaitFor(() => Core.Instance.GetOrderById((string)sent["id"], fixture.Connection.Id) != null, "the order");
        var order = Core.Instance.GetOrderById((string)sent["id"], fixture.Connection.Id);
        Assert.Same(limit, order.OrderType);
        Core.Instance.CancelOrder(new CancelOrderRequestParameters { Order = order });
        AlpacaFixture.WaitFor(() => Core.Instance.GetOrderById(order.Id, fixture.Connection.Id) == null, "the order to leave");
    }

    private TradingOperationResult PlaceMarket(Symbol symbol, Side side, double quantity)
        => Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
        {
            Symbol = symbol, Account = fixture.Connection.BusinessObjects.Accounts.Single(), Side = side, OrderTypeId = a.g.냚(), Quantity = quantity, TimeInForce = TimeInForce.Day
        });

    private string PlaceLimitBuy(Symbol symbol, double price, double quantity)
    {
        var placed = Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
        {
            Symbol = symbol, Account = fixture.Connection.BusinessObjects.Accounts.Single(), Side = Side.Buy, OrderTypeId = a.g.넁(), Price = price, Quantity = quantity, TimeInForce = TimeInForce.Day
        });
        Assert.Equal(TradingOperationResultStatus.Success, placed.Status);
        var id = (string)fixture.Server.Orders.Last(o => (string)o["symbol"] == symbol.Name)["id"];
        AlpacaFixture.WaitFor(() => Core.Instance.GetOrderById(id, fixture.Connection.Id) != null, "the order");
        return id;
    }
}
