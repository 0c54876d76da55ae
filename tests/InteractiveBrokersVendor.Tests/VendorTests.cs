using System.Collections.Concurrent;
using IBGatewayServer;
using TradingPlatform.BusinessLayer;

namespace InteractiveBrokersVendor.Tests;

/// <summary>The "IB Smart only" vendor as the program joins it: the core lists it, creates it and drives it.</summary>
public sealed class VendorTests : IDisposable
{
    private readonly GatewayServer server = new();
    private Connection connection;

    private Connection Connect(int port)
    {
        Core.Instance.Initialize();
        var info = Core.Instance.Connections.ConnectionsInfo.Single(i => i.VendorName == "IB Smart only");
        info.Settings = new List<SettingItem> { new SettingItemString("Host", "127.0.0.1"), new SettingItemInteger("Port", port) };
        connection = Core.Instance.Connections.CreateConnection(info);
        return connection;
    }

    [Fact]
    public void Connect_LoadsAccounts_SearchGivesSmartStocks_SymbolOffersDestinations()
    {
        var result = Connect(server.Port).Connect();
        Assert.True(result.Success, result.Message);
        Assert.Equal(new[] { "DU100001", "DU100002" }, connection.BusinessObjects.Accounts.Select(a => a.Id).OrderBy(x => x));

        var found = connection.SearchSymbols(new SearchSymbolsRequestParameters { FilterName = "AAPL" });
        var symbol = Assert.Single(found);
        Assert.Equal("APPLE INC", symbol.Description);
        Assert.Equal(SymbolType.Equities, symbol.SymbolType);

        var vendor = (SmartOnlyInteractiveBrokersVendor)connection.Vendor;
        Assert.NotNull(connection.GetSymbol(new GetSymbolRequestParameters { SymbolId = symbol.Id }));
        Assert.Equal(new[] { "SMART" }, vendor.GetAllDestinations(symbol.Id));
    }

    [Fact]
    public void Subscribe_DeliversQuotesAndLast_HistoryGivesDailyBars()
    {
        Assert.True(Connect(server.Port).Connect().Success);
        var symbol = connection.SearchSymbols(new SearchSymbolsRequestParameters { FilterName = "EUR" }).Single();
        symbol = connection.GetSymbol(new GetSymbolRequestParameters { SymbolId = symbol.Id });

        var quotes = new BlockingCollection<Quote>();
        var lasts = new BlockingCollection<Last>();
        symbol.NewQuote += (_, q) => quotes.Add(q);
        symbol.NewLast += (_, l) => lasts.Add(l);
        Assert.True(quotes.TryTake(out var quote, 60000));
        Assert.Equal(1.08495, quote.Bid, 5);
        Assert.Equal(1.08505, quote.Ask, 5);
        Assert.True(lasts.TryTake(out var last, 60000));
        Assert.Equal(1.085, last.Price, 5);

        var to = new DateTime(2026, 1, 5, 0, 0, 0, DateTimeKind.Utc);
        var items = connection.Vendor.LoadHistory(new HistoryRequestParameters { SymbolId = symbol.Id, FromTime = to.AddDays(-4), ToTime = to });
        Assert.Equal(4, items.Count);
        Assert.Equal(to.Ticks, items[^1].TicksLeft);
    }

    [Fact]
    public void NewQuoteSubscriber_GetsTheQuoteAtTheCurrentMark()
    {
        server.Mark(server.Instruments[0].ConId, 200);
        Assert.True(Connect(server.Port).Connect().Success);
        var quotes = new BlockingCollection<Quote>();
        Aapl().NewQuote += (_, q) => quotes.Add(q);
        Assert.True(quotes.TryTake(out var quote, 60000));
        Assert.Equal((199.99, 200.01), (quote.Bid, quote.Ask));
    }

    [Fact]
    public void PortfolioLotsOnSeveralExchanges_JoinIntoOneSmartPosition()
    {
        var aapl = server.Instruments[0];
        server.Portfolio.Add(("DU100001", aapl, "NASDAQ", 10, 100));
        server.Portfolio.Add(("DU100001", aapl, "ARCA", 30, 120));
        Assert.True(Connect(server.Port).Connect().Success);

        Assert.True(SpinWait.SpinUntil(() => connection.BusinessObjects.Positions.Any(p => p.Quantity == 40), 60000));
        var position = Assert.Single(connection.BusinessObjects.Positions);
        Assert.Equal("DU100001-AAPL|STK|USD|265598|SMART", position.Id);
        Assert.Equal(Side.Buy, position.Side);
        Assert.Equal(115, position.OpenPrice, 6);
    }

    [Fact]
    public void PositionPnL_IsThePortfolioUpdatesThenFollowsTheGatewaysPnlStream()
    {
        var aapl = server.Instruments[0];
        server.Portfolio.Add(("DU100001", aapl, "NASDAQ", 10, 180));
        Assert.True(Connect(server.Port).Connect().Success);
        Assert.True(SpinWait.SpinUntil(() => connection.BusinessObjects.Positions.Any(p => p.Quantity == 10), 60000));
        var position = connection.BusinessObjects.Positions.Single();
        // The list of symbols is not fixed: the position's symbol comes with its contract details.
        var symbol = connection.GetSymbol(new GetSymbolRequestParameters { SymbolId = "AAPL|STK|USD|265598|SMART" });
        PnLItem GrossPnL() => Core.Instance.CalculatePnL(new PnLRequestParameters
        {
            Symbol = symbol, Account = position.Account, PositionId = position.Id, Side = position.Side, Quantity = position.Quantity, OpenPrice = position.OpenPrice, ClosePrice = 1
        })?.GrossPnL;

        Assert.True(SpinWait.SpinUntil(() => server.Received.Contains("reqPnLSingle"), 60000), "the P/L subscription");
        // 10 shares bought at 180, marked at 190.25
        Assert.True(SpinWait.SpinUntil(() => GrossPnL()?.Value == 102.5, 60000), $"P/L {GrossPnL()?.Value}");
        Assert.Equal("USD", GrossPnL().AssetID);

        server.Mark(aapl.ConId, 200);
        Assert.True(SpinWait.SpinUntil(() => GrossPnL()?.Value == 200, 60000), $"P/L after the new mark: {GrossPnL()?.Value}");
    }

    [Fact]
    public void SmartOrder_GoesOutOnTheSmartContract_FillsAtTheAsk_AndOpensThePosition()
    {
        Assert.True(Connect(server.Port).Connect().Success);
        var found = connection.SearchSymbols(new SearchSymbolsRequestParameters { FilterName = "AAPL" }).Single();
        var symbol = connection.GetSymbol(new GetSymbolRequestParameters { SymbolId = found.Id });
        var filled = new ConcurrentQueue<OrderHistory>();
        Action<OrderHistory> onHistory = h => { if (h.Status == OrderStatus.Filled) filled.Enqueue(h); };
        Core.Instance.OrdersHistoryAdded += onHistory;
        try
        {
            var smart = new SelectItem("SMART", "SMART");
            var placed = Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
            {
                Symbol = symbol, Account = connection.BusinessObjects.GetAccount("DU100001"), Side = Side.Buy, OrderTypeId = OrderType.Market,
                Quantity = 5, TimeInForce = TimeInForce.Day,
                AdditionalParameters = new List<SettingItem> { new SettingItemSelectorLocalized("Destination", smart, new List<SelectItem> { smart }) }
            });
            Assert.Equal(TradingOperationResultStatus.Success, placed.Status);
            Assert.True(SpinWait.SpinUntil(() => filled.Any(h => h.Id == placed.OrderId), 60000), "the filled order");
            Assert.Equal("SMART", server.OrderExchanges[int.Parse(placed.OrderId)]);

            Assert.True(SpinWait.SpinUntil(() => connection.BusinessObjects.Positions.Any(p => p.Quantity == 5), 60000), "the position from the portfolio update");
            var position = connection.BusinessObjects.Positions.Single();
            Assert.Equal(("DU100001-AAPL|STK|USD|265598|SMART", Side.Buy, 190.26), (position.Id, position.Side, position.OpenPrice));
            Assert.DoesNotContain(connection.BusinessObjects.Orders, o => o.Id == placed.OrderId);
        }
        finally
        {
            Core.Instance.OrdersHistoryAdded -= onHistory;
        }
    }

    private Symbol Aapl()
    {
        var found = connection.SearchSymbols(new SearchSymbolsRequestParameters { FilterName = "AAPL" }).Single();
        return connection.GetSymbol(new GetSymbolRequestParameters { SymbolId = found.Id });
    }

    [Fact]
    public void WorkingLimitOrder_Cancels()
    {
        Assert.True(Connect(server.Port).Connect().Success);
        var placed = Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
        {
            Symbol = Aapl(), Account = connection.BusinessObjects.GetAccount("DU100001"), Side = Side.Buy, OrderTypeId = OrderType.Limit,
            Price = 180, Quantity = 5, TimeInForce = TimeInForce.Day
        });
        Assert.Equal(TradingOperationResultStatus.Success, placed.Status);
        Assert.True(SpinWait.SpinUntil(() => connection.BusinessObjects.Orders.Any(o => o.Id == placed.OrderId), 60000), "the working order");

        var cancelled = Core.Instance.CancelOrder(new CancelOrderRequestParameters { Order = connection.BusinessObjects.Orders.Single(o => o.Id == placed.OrderId) });
        Assert.Equal(TradingOperationResultStatus.Success, cancelled.Status);
        Assert.True(SpinWait.SpinUntil(() => connection.BusinessObjects.Orders.All(o => o.Id != placed.OrderId), 60000), "the order gone");
        Assert.Equal("Cancelled", server.OrderStates[int.Parse(placed.OrderId)]);
    }

    [Fact]
    public void Position_ClosesThroughCoreClosePosition()
    {
        Assert.True(Connect(server.Port).Connect().Success);
        var placed = Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
        {
            Symbol = Aapl(), Account = connection.BusinessObjects.GetAccount("DU100002"), Side = Side.Buy, OrderTypeId = OrderType.Market, Quantity = 5
        });
        Assert.Equal(TradingOperationResultStatus.Success, placed.Status);
        Assert.True(SpinWait.SpinUntil(() => connection.BusinessObjects.Positions.Any(p => p.Quantity == 5), 60000), "the position");

        var closed = Core.Instance.ClosePosition(connection.BusinessObjects.Positions.Single());
        Assert.Equal(TradingOperationResultStatus.Success, closed.Status);
        Assert.True(SpinWait.SpinUntil(() => connection.BusinessObjects.Positions.Length == 0, 60000), "the position closed");
        lock (server.Portfolio)
            Assert.Equal(0, server.Portfolio.Where(l => l.Account == "DU100002").Sum(l => l.Position));
    }

    [Fact]
    public void PartlyClosedPosition_KeepsItsOpenPrice()
    {
        Assert.True(Connect(server.Port).Connect().Success);
        TradingOperationResult Market(Side side, double quantity) => Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
        {
            Symbol = Aapl(), Account = connection.BusinessObjects.GetAccount("DU100001"), Side = side, OrderTypeId = OrderType.Market, Quantity = quantity
        });
        Assert.Equal(TradingOperationResultStatus.Success, Market(Side.Buy, 10).Status);
        Assert.True(SpinWait.SpinUntil(() => connection.BusinessObjects.Positions.Any(p => p.Quantity == 10), 60000), "the position");
        // 10 bought at the ask, 190.26; 4 sold at the bid, 190.24: 6 left, still opened at 190.26
        Assert.Equal(TradingOperationResultStatus.Success, Market(Side.Sell, 4).Status);
        Assert.True(SpinWait.SpinUntil(() => connection.BusinessObjects.Positions.Any(p => p.Quantity == 6), 60000), "the reduced position");
        Assert.Equal(190.26, connection.BusinessObjects.Positions.Single().OpenPrice, 6);
    }

    [Fact]
    public void Accounts_ShowTheGatewaysCash_AndFollowAFill()
    {
        Assert.True(Connect(server.Port).Connect().Success);
        Account Account(string id) => connection.BusinessObjects.GetAccount(id);
        Assert.True(SpinWait.SpinUntil(() => Account("DU100001")?.Balance == 100000 && Account("DU100002")?.Balance == 25000, 60000),
            $"balances {Account("DU100001")?.Balance} / {Account("DU100002")?.Balance}");
        Assert.Equal("USD", Account("DU100001").AccountCurrency.Id);

        var placed = Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
        {
            Symbol = Aapl(), Account = Account("DU100001"), Side = Side.Buy, OrderTypeId = OrderType.Market, Quantity = 10
        });
        Assert.Equal(TradingOperationResultStatus.Success, placed.Status);
        // 10 shares filled at the ask, 190.26
        Assert.True(SpinWait.SpinUntil(() => Math.Abs(Account("DU100001").Balance - (100000 - 1902.6)) < 1e-6, 60000), $"balance {Account("DU100001").Balance}");
    }

    [Fact]
    public void Connect_NoGatewayListening_Fails()
    {
        var port = server.Port;
        server.Dispose();
        var result = Connect(port).Connect();
        Assert.False(result.Success);
    }

    public void Dispose()
    {
        connection?.Disconnect();
        server.Dispose();
    }
}
