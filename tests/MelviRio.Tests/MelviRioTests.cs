using MelviRio;
using MelviRioServer;
using ProtoProtocol;
using TradingPlatform.BusinessLayer;

namespace MelviRio.Tests;

[Collection("MelviRio")]
public class MelviRioTests : IDisposable
{
    private readonly MelviRioTestServer server = new("trader", "secret", SettingsNames.XClientIdHeaderValue);

    public MelviRioTests()
    {
        SettingsNames.AuthUrl = server.AuthUrl;
        server.Accounts.Add(new AccountHeaderMsg
        {
            accountNumber = 7001,
            accountHeader = "EVAL-7001",
            accountDescription = "Evaluation",
            IsEnabled = true,
            IsTradingEnabled = true,
            Balance = new BalanceMsg { AccNumber = 7001 },
        });
    }

    public void Dispose() => server.Dispose();

    [Fact]
    public void Login_GivesTokenExchangesAndTradingAddress()
    {
        var auth = new Authorization().Get("trader", "secret", Environments.demo, CancellationToken.None);

        Assert.Null(auth.Message);
        Assert.Equal(server.Token, auth.Token);
        Assert.Equal(new[] { "CME;CBOT", "NYMEX" }, auth.Details);
        Assert.Equal(server.WsUrl, auth.Wss);
        Assert.True((bool)server.LastLogin["withDetails"]);
    }

    [Fact]
    public void Login_WrongPassword_CarriesTheServiceText()
    {
        var auth = new Authorization().Get("trader", "wrong", Environments.demo, CancellationToken.None);

        Assert.Equal("Invalid login or password", auth.Message);
        Assert.Null(auth.Token);
        Assert.False(new 낗.FeedLoginResult(auth).IsSuccess);
    }

    [Fact]
    public void WireClient_ConnectsLogsInAndListsAccounts()
    {
        var auth = new Authorization().Get("trader", "secret", Environments.demo, CancellationToken.None);
        var client = new WSSClient(new Config { Wss = auth.Wss, Token = auth.Token }, "MelviRio test", false);
        try
        {
            Assert.True(client.Connect(CancellationToken.None, out var error), error);
            var accounts = client.GetAccountInfos(CancellationToken.None, out error);

            Assert.Null(error);
            Assert.Equal(7001, Assert.Single(accounts).accountNumber);
            Assert.Equal(7001, Assert.Single(client.GetBalances(CancellationToken.None)).AccNumber);
        }
        finally
        {
            client.Disconnect();
        }
    }

    [Fact]
    public void WireClient_WrongToken_IsRefused()
    {
        var client = new WSSClient(new Config { Wss = server.WsUrl, Token = "stale" }, "MelviRio test", false);
        try
        {
            Assert.False(client.Connect(CancellationToken.None, out var error));
            Assert.Equal("Invalid token", error);
        }
        finally
        {
            client.Disconnect();
        }
    }

    [Fact]
    public void WireClient_PlacesAndCancelsAnOrder()
    {
        var client = new WSSClient(new Config { Wss = server.WsUrl, Token = server.Token }, "MelviRio test", false);
        try
        {
            Assert.True(client.Connect(CancellationToken.None, out var error), error);
            var order = new NewOrderParams { AccountId = 7001, ContractId = 55, OrderType = OrderTypeEnum.Limit, Price = 4500.25, Quantity = 2, SeqClientId = 31 };

            var serverId = client.NewOrder(order, CancellationToken.None, 1, out error);

            Assert.Null(error);
            Assert.NotNull(serverId);
            Assert.Equal(4500.25, server.Orders[serverId.Value].OrderPrice);
            Assert.True(client.CancelOrder(7001, serverId.Value, CancellationToken.None, out error), error);
            Assert.Empty(server.Orders);
        }
        finally
        {
            client.Disconnect();
        }
    }

    [Fact]
    public void WireClient_FirstOrderWhoseWaitIsCancelled_GivesNoIdAndAnError()
    {
        var client = new WSSClient(new Config { Wss = server.WsUrl, Token = server.Token }, "MelviRio test", false);
        try
        {
            Assert.True(client.Connect(CancellationToken.None, out var error), error);
            var order = new NewOrderParams { AccountId = 7001, ContractId = 55, OrderType = OrderTypeEnum.Limit, Price = 4500.25, Quantity = 2, SeqClientId = 32 };
            server.OrderAnswers.Reset();

            var serverId = client.NewOrder(order, new CancellationToken(true), 1, out error);

            Assert.Null(serverId);
            Assert.False(string.IsNullOrEmpty(error));
        }
        finally
        {
            server.OrderAnswers.Set();
            client.Disconnect();
        }
    }

    [Fact]
    public void TradingVendor_ThroughTheCore_ListsAccountsPlacesAndCancelsAnOrder()
    {
        var connection = ConnectTradingVendor();
        try
        {
            var account = Assert.Single(connection.BusinessObjects.Accounts);
            Assert.Equal(("7001", "EVAL-7001"), (account.Id, account.Name));
            var symbol = connection.BusinessObjects.GetSymbol(BehindGuardMelviRio.SYMBOL);

            var placed = Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
            {
                Symbol = symbol, Account = account, Side = Side.Sell, OrderTypeId = OrderType.Limit, Price = 4500.25, Quantity = 2
            });
            Assert.Equal(TradingOperationResultStatus.Success, placed.Status);
            var wire = Assert.Single(server.Orders.Values);
            Assert.Equal((55L, -2, 4500.25), (wire.ContractId, wire.PendingQty, wire.OrderPrice));
            WaitFor(() => Core.Instance.GetOrderById(placed.OrderId, connection.Id) != null);
            var order = Core.Instance.GetOrderById(placed.OrderId, connection.Id);
            Assert.Equal((4500.25, 2d, Side.Sell), (order.Price, order.TotalQuantity, order.Side));

            var cancelled = Core.Instance.CancelOrder(new CancelOrderRequestParameters { Order = order });
            Assert.Equal(TradingOperationResultStatus.Success, cancelled.Status);
            Assert.Empty(server.Orders);
            WaitFor(() => Core.Instance.GetOrderById(placed.OrderId, connection.Id) == null);
        }
        finally
        {
            connection.Disconnect();
        }
    }

    // Job: a working order revised through the core is changed on the server, which reports it with its new price.
    [Fact]
    public void TradingVendor_ModifiedOrderTakesItsNewPrice()
    {
        var connection = ConnectTradingVendor();
        try
        {
            var symbol = connection.BusinessObjects.GetSymbol(BehindGuardMelviRio.SYMBOL);
            var placed = Core.Instance.PlaceOrder(new PlaceOrderRequestParameters { Symbol = symbol, Account = connection.BusinessObjects.Accounts.Single(), Side = Side.Buy, OrderTypeId = OrderType.Limit, Price = 4400, Quantity = 1 });
            WaitFor(() => Core.Instance.GetOrderById(placed.OrderId, connection.Id) != null);

            var modified = Core.Instance.ModifyOrder(new ModifyOrderRequestParameters(Core.Instance.GetOrderById(placed.OrderId, connection.Id)) { Price = 4410 });

            Assert.Equal(TradingOperationResultStatus.Success, modified.Status);
            Assert.Equal(4410, Assert.Single(server.Orders.Values).OrderPrice);
            WaitFor(() => Core.Instance.GetOrderById(placed.OrderId, connection.Id)?.Price == 4410);
        }
        finally
        {
            connection.Disconnect();
        }
    }

    [Fact]
    public void TradingVendor_OrderTheServerRefuses_FailsWithItsReason()
    {
        var connection = ConnectTradingVendor();
        try
        {
            var refused = connection.Vendor.PlaceOrder(new PlaceOrderRequestParameters
            {
                Symbol = connection.BusinessObjects.GetSymbol(BehindGuardMelviRio.SYMBOL), AccountId = "9999", Side = Side.Buy, OrderTypeId = OrderType.Market, Quantity = 1
            });

            Assert.Equal((TradingOperationResultStatus.Failure, "Unknown account"), (refused.Status, refused.Message));
        }
        finally
        {
            connection.Disconnect();
        }
    }

    [Fact]
    public void TradingVendor_PnLIsThePriceMoveInTicksTimesTheTickValue()
    {
        var connection = ConnectTradingVendor();
        try
        {
            var pnl = connection.Vendor.CalculatePnL(new PnLRequestParameters
            {
                Symbol = connection.BusinessObjects.GetSymbol(BehindGuardMelviRio.SYMBOL), Side = Side.Sell, OpenPrice = 100.5, ClosePrice = 100, Quantity = 2
            });

            Assert.Equal(50, pnl.GrossPnL.Value);
        }
        finally
        {
            connection.Disconnect();
        }
    }

    // Job: the vendor's contract cache (the part's Symbols) asks the server for a symbol's contract once and keeps it.
    [Fact]
    public void TradingVendor_ContractOfASymbolIsAskedOnceThenKept()
    {
        var connection = ConnectTradingVendor();
        try
        {
            var order = new PlaceOrderRequestParameters
            {
                Symbol = connection.BusinessObjects.GetSymbol(BehindGuardMelviRio.SYMBOL), AccountId = "7001", Side = Side.Buy, OrderTypeId = OrderType.Limit, Price = 4400, Quantity = 1
            };
            Assert.Equal(TradingOperationResultStatus.Success, connection.Vendor.PlaceOrder(order).Status);
            server.Contracts.Clear();

            Assert.Equal(TradingOperationResultStatus.Success, connection.Vendor.PlaceOrder(order).Status);
            Assert.All(server.Orders.Values, o => Assert.Equal(55L, o.ContractId));
            Assert.Equal(2, server.Orders.Count);
        }
        finally
        {
            connection.Disconnect();
        }
    }

    // Job: on the stand-in a market order fills; the position, the balance (the P/L a closing fill realizes) and the
    // trades follow without a reconnect; a working order carries its symbol.
    [Fact]
    public void TradingVendor_MarketOrdersFill_PositionBalanceAndTradesFollow_OrdersCarryTheirSymbol()
    {
        var connection = ConnectTradingVendor();
        try
        {
            var account = connection.BusinessObjects.Accounts.Single();
            var symbol = connection.BusinessObjects.GetSymbol(BehindGuardMelviRio.SYMBOL);
            var limit = Core.Instance.PlaceOrder(new PlaceOrderRequestParameters { Symbol = symbol, Account = account, Side = Side.Buy, OrderTypeId = OrderType.Limit, Price = 4400, Quantity = 1 });
            WaitFor(() => Core.Instance.GetOrderById(limit.OrderId, connection.Id) != null);
            Assert.Same(symbol, Core.Instance.GetOrderById(limit.OrderId, connection.Id).Symbol);

            server.Prices[55] = 4500;
            Assert.Equal(TradingOperationResultStatus.Success, Core.Instance.PlaceOrder(new PlaceOrderRequestParameters { Symbol = symbol, Account = account, Side = Side.Buy, OrderTypeId = OrderType.Market, Quantity = 2 }).Status);
            WaitFor(() => connection.BusinessObjects.Positions.Any(p => p.Quantity == 2));
            var position = connection.BusinessObjects.Positions.Single();
            Assert.Equal((Side.Buy, 4500d, symbol), (position.Side, position.OpenPrice, position.Symbol));

            // sold 1 of 2 at 4501: 4 ticks of 12.5 realized
            server.Prices[55] = 4501;
            Assert.Equal(TradingOperationResultStatus.Success, Core.Instance.PlaceOrder(new PlaceOrderRequestParameters { Symbol = symbol, Account = account, Side = Side.Sell, OrderTypeId = OrderType.Market, Quantity = 1 }).Status);
            WaitFor(() => account.Balance == 50 && connection.BusinessObjects.Positions.Single().Quantity == 1);
            WaitFor(() => connection.BusinessObjects.Trades.Length == 2);
            Assert.Equal(50, connection.BusinessObjects.Trades.Single(t => t.Side == Side.Sell).GrossPnl.Value);
        }
        finally
        {
            connection.Disconnect();
        }
    }

    // Job: a limit order its contract's price crosses fills at once at that price.
    [Fact]
    public void TradingVendor_LimitOrderThePriceCrosses_Fills()
    {
        server.Prices[55] = 4500;
        var connection = ConnectTradingVendor();
        try
        {
            var placed = Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
            {
                Symbol = connection.BusinessObjects.GetSymbol(BehindGuardMelviRio.SYMBOL), Account = connection.BusinessObjects.Accounts.Single(), Side = Side.Buy, OrderTypeId = OrderType.Limit, Price = 4510, Quantity = 1
            });

            Assert.Equal(TradingOperationResultStatus.Success, placed.Status);
            WaitFor(() => connection.BusinessObjects.Positions.Any(p => p.Quantity == 1 && p.OpenPrice == 4500));
            Assert.Empty(server.Orders);
        }
        finally
        {
            connection.Disconnect();
        }
    }

    // Job: closing a position sends the flat request; the stand-in flattens it at the contract's price.
    [Fact]
    public void TradingVendor_ClosePosition_FlattensIt()
    {
        server.Prices[55] = 4500;
        var connection = ConnectTradingVendor();
        try
        {
            var account = connection.BusinessObjects.Accounts.Single();
            var symbol = connection.BusinessObjects.GetSymbol(BehindGuardMelviRio.SYMBOL);
            Assert.Equal(TradingOperationResultStatus.Success, Core.Instance.PlaceOrder(new PlaceOrderRequestParameters { Symbol = symbol, Account = account, Side = Side.Sell, OrderTypeId = OrderType.Market, Quantity = 3 }).Status);
            WaitFor(() => connection.BusinessObjects.Positions.Length == 1);

            server.Prices[55] = 4499.5;
            Assert.Equal(TradingOperationResultStatus.Success, Core.Instance.ClosePosition(connection.BusinessObjects.Positions.Single()).Status);
            WaitFor(() => connection.BusinessObjects.Positions.Length == 0);
            WaitFor(() => account.Balance == 3 * 2 * 12.5);
        }
        finally
        {
            connection.Disconnect();
        }
    }

    // Job: MelviRio's market data (070's dxFeed token path) runs through the login's own token, on the feed a setting names.
    [Fact]
    public void MarketData_RunsThroughTheLoginsOwnToken()
    {
        const string front = "/ESH25:XCME";
        using var feed = new DxFeedServer.DxFeedTestServer();
        feed.AddProfile(("TYPE", "FUTURE"), ("SYMBOL", front), ("DESCRIPTION", "E-mini S&P 500 Mar 2025"), ("EXCHANGES", "XCME"), ("CURRENCY", "USD"),
            ("PRODUCT", "/ES:XCME"), ("MULTIPLIER", "50"), ("EXPIRATION", "2025-03-21"), ("MMY", "202503"), ("PRICE_INCREMENTS", "0.25"), ("TRADING_HOURS", "CME(name=CME)"));
        feed.AddToken(server.Token);
        global::DxFeedVendor.DxFeedRealVendor.IpfUrl = feed.IpfUrl;
        global::DxFeedVendor.DxFeedRealVendor.TokenDemoFeed = feed.FeedAddress;
        global::DxFeedVendor.DxFeedClient.CandledataProdUrl = feed.CandledataUrl;
        global::DxFeedVendor.SessionsManagers.DxFeedSymbolSessionsManager.REQUEST_URI = feed.ScheduleUrl;
        Core.Instance.Initialize();
        var connection = BehindGuardMelviRioData.CreateConnection("trader", "secret");
        var connected = connection.Connect();
        Assert.True(connected.Success, connected.Message);
        var symbol = connection.BusinessObjects.GetSymbol(front);
        var bids = new System.Collections.Concurrent.ConcurrentQueue<double>();
        QuoteHandler onQuote = (_, q) => bids.Enqueue(q.Bid);
        symbol.NewQuote += onQuote;
        try
        {
            WaitFor(() => feed.SubscribersOf("Quote", front) > 0);
            feed.PublishQuote(front, 5000, 3, 5000.25, 4, DateTime.UtcNow);
            WaitFor(() => bids.Contains(5000));
        }
        finally
        {
            symbol.NewQuote -= onQuote;
            connection.Disconnect();
        }
    }

    private Connection ConnectTradingVendor()
    {
        server.Contracts.Add(new ContractRespMsg { FeedSymbol = BehindGuardMelviRio.SYMBOL, ContractId = 55, contractInfo = new ContractInfoMsg { TickSize = 0.25, TickValue = 12.5 } });
        Core.Instance.Initialize();
        var connection = BehindGuardMelviRio.CreateConnection("trader", "secret");
        var connected = connection.Connect();
        Assert.True(connected.Success, connected.Message);
        return connection;
    }

    private static void WaitFor(Func<bool> condition)
    {
        var until = DateTime.UtcNow.AddSeconds(60);
        while (!condition() && DateTime.UtcNow < until)
            Thread.Sleep(50);
        Assert.True(condition());
    }
}
