using ProjectXServer;
using ProjectXVendor;
using TradingPlatform.BusinessLayer;
using static ProjectXServer.ProjectXTestServer;

namespace WeltenoVendors.Tests;

/// <summary>
/// The replacement gateway (a user with a visible and a hidden account, ES and MES contracts, minute bars, an open
/// position) and one connection of the part's ProjectX vendor through the core; a server "Local" added to the
/// vendor's server list points it at the gateway. ProjectX's Connect has no licence check.
/// </summary>
public sealed class ProjectXFixture : IDisposable
{
    public const string User = "trader", Password = "secret";
    public static readonly DateTime Minute = new(2024, 3, 4, 14, 30, 0, DateTimeKind.Utc);

    public ProjectXTestServer Server { get; } = new(User, Password);
    public Connection Connection { get; }

    public ProjectXFixture()
    {
        Server.AddAccount(7001, "PX-EVAL-7001", 50_000);
        Server.AddAccount(7002, "PX-HIDDEN", 1_000, isVisible: false);
        Server.AddContract(new Contract("CON.F.US.EP.H25", "ESH5", "E-mini S&P 500: March 2025", 0.25, 12.5));
        Server.AddContract(new Contract("CON.F.US.MES.H25", "MESH5", "Micro E-mini S&P 500: March 2025", 0.25, 1.25));
        Server.AddBars("CON.F.US.EP.H25", 2, 1, new Bar(Minute, 5000, 5002.25, 4999.5, 5001, 320), new Bar(Minute.AddMinutes(1), 5001, 5003, 5000.75, 5002.5, 210));
        Server.AddPosition(900, 7001, "CON.F.US.EP.H25", true, 2, 4998.75);
        if (!ProjectXUtils.AvailableServers.Any(s => s.Name == "Local"))
            ProjectXUtils.AvailableServers.Add(new ProjectXUtils.ProjectXServer("Local", Server.RestEndpoint, Server.MarketHub, Server.UserHub));

        Core.Instance.Initialize();
        Connection = CreateConnection(Password);
        var result = Connection.Connect();
        Assert.True(result.Success, result.Message);
    }

    public static Connection CreateConnection(string password)
    {
        var info = Core.Instance.Connections.ConnectionsInfo.Single(i => i.VendorName == "ProjectX");
        var local = new SelectItem("Local", "Local");
        info.Settings = new List<SettingItem>
        {
            new SettingItemGroup("ConnectionGroup", new List<SettingItem>
            {
                new SettingItemString("Username", User),
                new SettingItemPassword("Password", new PasswordHolder(password)),
                new SettingItemSelectorLocalized("Server", local, new List<SelectItem> { local })
            })
        };
        return Core.Instance.Connections.CreateConnection(info);
    }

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
public sealed class ProjectXCollection : ICollectionFixture<ProjectXFixture>
{
    public const string Name = "ProjectX";
}

[Collection(ProjectXCollection.Name)]
public sealed class ProjectXVendorTests
{
    private readonly ProjectXFixture fixture;

    public ProjectXVendorTests(ProjectXFixture fixture) => this.fixture = fixture;

    [Fact]
    public void ConnectLoadsTheVisibleAccountsAndOpenPositions()
    {
        var account = fixture.Connection.BusinessObjects.Accounts.Single();
        Assert.Equal(("7001", 50_000d), (account.Id, account.Balance));

        var position = fixture.Connection.BusinessObjects.Positions.Single();
        Assert.Equal(("CON.F.US.EP.H25", Side.Buy, 2d, 4998.75), (position.Symbol.Id, position.Side, position.Quantity, position.OpenPrice));
    }

    [Fact]
    public void WrongPasswordIsRefusedWithTheLoginErrorText()
    {
        var result = ProjectXFixture.CreateConnection("wrong").Connect();

        Assert.False(result.Success);
        Assert.Equal("Invalid credentials", result.Message);
    }

    [Fact]
    public void EachListedRootKeepsOnlyItsOwnContracts()
    {
        var es = fixture.Symbol("CON.F.US.EP.H25");
        Assert.Equal(("ESH5", 0.25), (es.Name, es.TickSize));
        // "ES" also finds MESH5; it is listed once, under its own root MES
        Assert.Single(fixture.Connection.BusinessObjects.Symbols, s => s.Name == "MESH5");
    }

    [Fact]
    public void QuotesStreamFromTheMarketHub()
    {
        var es = fixture.Symbol("CON.F.US.EP.H25");
        var quotes = new List<Quote>();
        QuoteHandler onQuote = (_, q) => { lock (quotes) quotes.Add(q); };
        es.NewQuote += onQuote;
        try
        {
            ProjectXFixture.WaitFor(() => fixture.Server.IsQuoteSubscribed("CON.F.US.EP.H25"), "the quote subscription");
            ProjectXFixture.WaitFor(() =>
            {
                fixture.Server.PublishQuote("CON.F.US.EP.H25", 5001.25m, 5001.5m, 5001.25m);
                lock (quotes) return quotes.Any(q => (q.Bid, q.Ask) == (5001.25, 5001.5));
            }, "a quote");
        }
        finally
        {
            es.NewQuote -= onQuote;
        }
    }

    [Fact]
    public void NewQuoteSubscriberGetsTheCurrentQuote()
    {
        const string es = "CON.F.US.EP.H25";
        ProjectXFixture.WaitFor(() => !fixture.Server.IsQuoteSubscribed(es), "no quote subscription");
        fixture.Server.PublishQuote(es, 5003m, 5003.25m, 5003m);
        var symbol = fixture.Symbol(es);
        Quote quote = null;
        QuoteHandler onQuote = (_, q) => quote ??= q;
        symbol.NewQuote += onQuote;
        try
        {
            ProjectXFixture.WaitFor(() => quote != null, "the current quote");
            Assert.Equal((5003d, 5003.25), (quote.Bid, quote.Ask));
        }
        finally
        {
            symbol.NewQuote -= onQuote;
        }
    }

    [Fact]
    public void DepthKeepsComingAfterItsContractsQuotesAreUnsubscribed()
    {
        const string mes = "CON.F.US.MES.H25";
        var symbol = fixture.Symbol(mes);
        DOMQuote dom = null;
        QuoteHandler onQuote = (_, _) => { };
        Level2Handler onLevel2 = (_, _, d) => dom = d ?? dom;
        symbol.NewQuote += onQuote;
        symbol.NewLevel2 += onLevel2;
        try
        {
            ProjectXFixture.WaitFor(() => fixture.Server.IsQuoteSubscribed(mes) && fixture.Server.IsDepthSubscribed(mes), "the quote and depth subscriptions");
            symbol.NewQuote -= onQuote;
            ProjectXFixture.WaitFor(() => !fixture.Server.IsQuoteSubscribed(mes), "the quotes to be unsubscribed");
            ProjectXFixture.WaitFor(() =>
            {
                fixture.Server.PublishDepth(mes, (1, 5002m, 3), (2, 5001.75m, 6));
                return dom?.Asks.Any(a => a.Price == 5002) == true;
            }, "the book");
        }
        finally
        {
            symbol.NewQuote -= onQuote;
            symbol.NewLevel2 -= onLevel2;
        }
    }

    [Fact]
    public void MinuteBarsLoadOldestFirst()
    {
        var bars = fixture.Symbol("CON.F.US.EP.H25").GetHistory(Period.MIN1, ProjectXFixture.Minute, ProjectXFixture.Minute.AddMinutes(2)).Cast<HistoryItemBar>().ToArray();

        Assert.Equal(2, bars.Length);
        Assert.Equal((ProjectXFixture.Minute, 5000d, 5002.25, 4999.5, 5001d, 320d), (bars[0].TimeLeft, bars[0].Open, bars[0].High, bars[0].Low, bars[0].Close, bars[0].Volume));
        Assert.Equal(5002.5, bars[1].Close);
    }

    [Fact]
    public void LimitOrderIsPlacedModifiedAndCancelledOnTheGateway()
    {
        var placed = Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
        {
            Symbol = fixture.Symbol("CON.F.US.EP.H25"), Account = fixture.Connection.BusinessObjects.Accounts.Single(), Side = Side.Buy,
            OrderTypeId = OrderType.Limit, Price = 4990, Quantity = 2, TimeInForce = TimeInForce.Day
        });
        Assert.Equal(TradingOperationResultStatus.Success, placed.Status);
        var id = placed.OrderId;
        ProjectXFixture.WaitFor(() => Core.Instance.GetOrderById(id, fixture.Connection.Id) != null, "the order from the user hub");
        var order = Core.Instance.GetOrderById(id, fixture.Connection.Id);
        Assert.Equal((4990d, 2d, Side.Buy), (order.Price, order.TotalQuantity, order.Side));

        Assert.Equal(TradingOperationResultStatus.Success, Core.Instance.ModifyOrder(new ModifyOrderRequestParameters(order) { Price = 4995, Quantity = 3 }).Status);
        ProjectXFixture.WaitFor(() => order.Price == 4995, "the modified price");
        var kept = fixture.Server.OpenOrders(7001).Single(o => (string)o["id"] == id);
        Assert.Equal((4995m, 3), ((decimal)kept["limitPrice"], (int)kept["size"]));
        Assert.Equal(3d, order.TotalQuantity);

        Assert.Equal(TradingOperationResultStatus.Success, Core.Instance.CancelOrder(new CancelOrderRequestParameters { Order = order }).Status);
        ProjectXFixture.WaitFor(() => Core.Instance.GetOrderById(id, fixture.Connection.Id) == null, "the order to leave");
        Assert.DoesNotContain(fixture.Server.OpenOrders(7001), o => (string)o["id"] == id);
        // A cancelled order can't be cancelled again.
        var again = Core.Instance.CancelOrder(new CancelOrderRequestParameters { Order = order });
        Assert.Equal(TradingOperationResultStatus.Failure, again.Status);
    }

    [Fact]
    public void MarketOrderFillsIntoATradeThatPrintsOnTheMarketBesideTheDepth()
    {
        const string mes = "CON.F.US.MES.H25";
        var symbol = fixture.Symbol(mes);
        Last last = null;
        DOMQuote dom = null;
        LastHandler onLast = (_, l) => last ??= l;
        Level2Handler onLevel2 = (_, _, d) => dom ??= d;
        symbol.NewLast += onLast;
        symbol.NewLevel2 += onLevel2;
        try
        {
            ProjectXFixture.WaitFor(() => fixture.Server.IsTradeSubscribed(mes) && fixture.Server.IsDepthSubscribed(mes) && fixture.Server.IsUserSubscribed("trades:7001"), "the trade, depth and fill subscriptions");
            fixture.Server.PublishDepth(mes, (1, 5001.25m, 7), (1, 5001.5m, 4), (2, 5001m, 5), (2, 5000.75m, 9));
            ProjectXFixture.WaitFor(() => dom != null, "the book");
            Assert.Equal(new[] { (5001.25, 7d), (5001.5, 4d) }, dom.Asks.Select(a => (a.Price, a.Size)).ToArray());
            Assert.Equal(new[] { (5001d, 5d), (5000.75, 9d) }, dom.Bids.Select(b => (b.Price, b.Size)).ToArray());

            fixture.Server.PublishQuote(mes, 5001m, 5001.25m, 5001m);
            var placed = Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
            {
                Symbol = symbol, Account = fixture.Connection.BusinessObjects.Accounts.Single(), Side = Side.Buy,
                OrderTypeId = OrderType.Market, Quantity = 2, TimeInForce = TimeInForce.Day
            });
            Assert.Equal(TradingOperationResultStatus.Success, placed.Status);

            ProjectXFixture.WaitFor(() => fixture.Connection.BusinessObjects.Trades.Any(t => t.OrderId == placed.OrderId), "the fill from the user hub");
            var trade = fixture.Connection.BusinessObjects.Trades.Single(t => t.OrderId == placed.OrderId);
            Assert.Equal((mes, 5001.25, 2d, Side.Buy), (trade.Symbol.Id, trade.Price, trade.Quantity, trade.Side));
            ProjectXFixture.WaitFor(() => last != null, "the fill's print on the market hub");
            Assert.Equal((5001.25, 2d, AggressorFlag.Buy), (last.Price, last.Size, last.AggressorFlag));

            IList<Trade> history = null;
            Core.Instance.GetTrades(new TradesHistoryRequestParameters { From = DateTime.UtcNow.AddHours(-1), To = DateTime.UtcNow.AddHours(1) }, (t, _) => history = t, fixture.Connection.Id);
            Assert.Contains(history, t => t.Id == trade.Id && t.Price == 5001.25);

            // the fill opens the account's position, and closing it flattens it
            ProjectXFixture.WaitFor(() => fixture.Connection.BusinessObjects.Positions.Any(p => p.Symbol.Id == mes), "the position from the user hub");
            var position = fixture.Connection.BusinessObjects.Positions.Single(p => p.Symbol.Id == mes);
            Assert.Equal((Side.Buy, 2d, 5001.25), (position.Side, position.Quantity, position.OpenPrice));
            var closed = Core.Instance.ClosePosition(new ClosePositionRequestParameters { Position = position, CloseQuantity = 2 });
            Assert.True(closed.Status == TradingOperationResultStatus.Success, closed.Message);
            ProjectXFixture.WaitFor(() => fixture.Connection.BusinessObjects.Positions.All(p => p.Symbol.Id != mes), "the position to close");
        }
        finally
        {
            symbol.NewLast -= onLast;
            symbol.NewLevel2 -= onLevel2;
        }
    }
}
