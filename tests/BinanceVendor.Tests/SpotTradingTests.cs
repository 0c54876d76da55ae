using TradingPlatform.BusinessLayer;

namespace BinanceVendor.Tests;

/// <summary>
/// The spot profile ("{넁}") with an API key and secret: a second connection on the collection's replacement exchange,
/// whose account holds 10000 USDT and 1 BTC. Orders go through the core as the platform places them.
/// </summary>
[Collection(SpotCollection.Name)]
public sealed class SpotTradingTests
{
    private const string ApiKey = "spot-trader", SecretKey = "spot-trader-secret";
    private static readonly object Gate = new();
    private static Connection trading;

    private readonly SpotFixture fixture;

    public SpotTradingTests(SpotFixture fixture)
    {
        this.fixture = fixture;
    }

    private Connection Trading()
    {
        lock (Gate)
            return trading ??= Connect(ApiKey, SecretKey);
    }

    /// <summary>A spot connection of its own account (10000 USDT and 1 BTC at the exchange) with these keys.</summary>
    private Connection Connect(string ApiKey, string SecretKey)
    {
        {
            fixture.Server.Trading.AddAccount(ApiKey, SecretKey, new Dictionary<string, decimal> { ["USDT"] = 10000m, ["BTC"] = 1m });
            낗.SpotVendorBuilder.UserDataWssEndpoint = fixture.Server.WsApiAddress;
            var info = Core.Instance.Connections.ConnectionsInfo.Single(i => i.VendorName == "{냇}" && i.Name == "{넁}");
            var keys = new List<SettingItem>
            {
                new SettingItemGroup("{냧}", new List<SettingItem>
                {
                    new SettingItemString("{넌냉}", ApiKey, 0),
                    new SettingItemPassword("{넌넆}", new PasswordHolder(SecretKey, false, null), 0),
                }, 0),
                // Open orders are checked against the exchange every 10 seconds (the least the setting allows).
                new SettingItemGroup("{넑}", new List<SettingItem> { new SettingItemInteger("{넌냈}", 10, 0) }, 0),
            };
            var connection = Core.Instance.Connections.CreateConnection(info, keys);
            var result = connection.Connect();
            Assert.True(result.Success, result.Message);
            return connection;
        }
    }

    // The connection is a multi-vendor: its report types and reports are its spot trading vendor's (they fell to the base
    // defaults: none, null). The transaction report through Core.GetReport lists the account's fill at the exchange (its
    // settings named as the vendor reads them, its hidden names' markers). On an account of its own, whose fill changes
    // no other test's balances.
    [Fact]
    public void The_transaction_report_lists_the_accounts_fill_at_the_exchange()
    {
        var connection = Connect("spot-reporter", "spot-reporter-secret");
        try
        {
            fixture.Server.Trading.TryGetAccount("spot-reporter", out var account);
            var from = DateTime.UtcNow.AddMinutes(-1);
            fixture.Server.Trading.NewOrder(account, "spot", new Dictionary<string, string> { ["symbol"] = "BTCUSDT", ["side"] = "BUY", ["type"] = "MARKET", ["quantity"] = "0.01" },
                DateTimeOffset.UtcNow.ToUnixTimeMilliseconds(), false);
            var type = connection.BusinessObjects.ReportTypes.Single(t => t.Name == "Transaction History");
            type.Settings = new List<SettingItem>
            {
                new SettingItemSymbol("{넌냭}", connection.BusinessObjects.GetSymbol("BTCUSDT")),
                new SettingItemDateTime("{넌냼}", from),
                new SettingItemDateTime("{넌넄}", DateTime.UtcNow.AddMinutes(1)),
            };

            // as 046's reports panel asks it: no progress of its own
            var report = Core.Instance.GetReport(new ReportRequestParameters { ReportType = type });

            var row = Assert.Single(report.Rows);
            Assert.Contains("GET /api/v3/myTrades", fixture.Server.Requests);
            Assert.Equal(0.01, row.Cells[6].Value);
        }
        finally
        {
            connection.Disconnect();
        }
    }

    [Fact]
    public void Lists_the_account_and_its_balances_valued_at_the_exchanges_prices()
    {
        var connection = Trading();

        Assert.Single(connection.BusinessObjects.Accounts);
        Assert.Contains("GET /api/v3/account", fixture.Server.Requests);

        var balances = connection.Vendor.GetCryptoAssetBalances(CancellationToken.None);
        var btc = balances.Single(b => b.AssetId == "BTC");
        // BTC is valued through the BTCUSDT price the exchange gives (its mid, 30000).
        Assert.Equal((1d, 0d, 1d, 30000d), (btc.AvailableBalance, btc.ReservedBalance, btc.TotalBalance, btc.TotalInUSD));
        Assert.Equal(10000d, balances.Single(b => b.AssetId == "USDT").AvailableBalance);
    }

    [Fact]
    public void Places_and_cancels_a_spot_limit_order()
    {
        var connection = Trading();
        var btc = connection.BusinessObjects.GetSymbol("BTCUSDT");
        var account = connection.BusinessObjects.Accounts.Single();

        var placed = Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
        {
            Symbol = btc, Account = account, Side = Side.Buy, OrderTypeId = OrderType.Limit, Price = 29000, Quantity = 0.01, TimeInForce = TimeInForce.GTC,
        });
        Assert.Equal(TradingOperationResultStatus.Success, placed.Status);
        SpotFixture.WaitFor(() => Core.Instance.GetOrderById(placed.OrderId, connection.Id) != null, "the order");
        var order = Core.Instance.GetOrderById(placed.OrderId, connection.Id);
        Assert.Equal((29000d, 0.01, Side.Buy, OrderType.Limit), (order.Price, order.TotalQuantity, order.Side, order.OrderTypeId));

        // The exchange holds it as a resting LIMIT order, its cost locked; the open orders list has it.
        var serverOrder = fixture.Server.Trading.OpenOrders(fixture.Server.Trading.TryGetAccount(ApiKey, out var a) ? a : null, "spot", false, "BTCUSDT").Single();
        Assert.Equal(("LIMIT", 290m), (serverOrder.Type, a.Balances["USDT"].Locked));
        Assert.Contains(connection.Vendor.GetPendingOrders(CancellationToken.None), o => o.OrderId == placed.OrderId);

        var cancelled = Core.Instance.CancelOrder(new CancelOrderRequestParameters { Order = order });
        Assert.Equal(TradingOperationResultStatus.Success, cancelled.Status);
        SpotFixture.WaitFor(() => Core.Instance.GetOrderById(placed.OrderId, connection.Id) == null, "the order to leave");
        Assert.Equal(("CANCELED", 0m), (serverOrder.Status, a.Balances["USDT"].Locked));

        // The vendor no longer holds the order: a second cancel is refused before it reaches the exchange.
        var requests = fixture.Server.Requests.Count(r => r == "DELETE /api/v3/order");
        var again = Core.Instance.CancelOrder(new CancelOrderRequestParameters { Order = order });
        Assert.Equal(TradingOperationResultStatus.Failure, again.Status);
        Assert.EndsWith(placed.OrderId, again.Message);
        Assert.Equal(requests, fixture.Server.Requests.Count(r => r == "DELETE /api/v3/order"));
    }

    // A fill at the exchange moves the platform's balances without a reconnect: the exchange pushes the balances after it
    // on the account's user-data stream (outboundAccountPosition), from which the vendor updates its account. On an
    // account of its own.
    [Fact]
    public void A_spot_market_buy_moves_the_platforms_balances()
    {
        var connection = Connect("spot-buyer", "spot-buyer-secret");
        try
        {
            var account = (CryptoAccount)connection.BusinessObjects.Accounts.Single();
            var placed = Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
            {
                Symbol = connection.BusinessObjects.GetSymbol("BTCUSDT"), Account = account, Side = Side.Buy, OrderTypeId = OrderType.Market,
                Quantity = 0.01, TimeInForce = TimeInForce.IOC,
            });
            Assert.Equal(TradingOperationResultStatus.Success, placed.Status);

            fixture.Server.Trading.TryGetAccount("spot-buyer", out var held);
            var usdt = (double)held.Balances["USDT"].Free;
            Assert.True(usdt < 10000);
            SpotFixture.WaitFor(() => account.TryGetAssetBalances("BTC", out var btc) && btc.TotalBalance == 1.01
                && account.TryGetAssetBalances("USDT", out var quote) && quote.TotalBalance == usdt, "the balances after the fill");
        }
        finally
        {
            connection.Disconnect();
        }
    }

    [Fact]
    public void An_order_the_exchange_refuses_fails_with_its_message_and_symbol()
    {
        var connection = Trading();
        var btc = connection.BusinessObjects.GetSymbol("BTCUSDT");

        var placed = Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
        {
            Symbol = btc, Account = connection.BusinessObjects.Accounts.Single(), Side = Side.Buy, OrderTypeId = OrderType.Limit,
            Price = 29000, Quantity = 5, TimeInForce = TimeInForce.GTC,
        });

        Assert.Equal(TradingOperationResultStatus.Failure, placed.Status);
        Assert.Contains("insufficient balance", placed.Message);
        Assert.Contains("BTCUSDT", placed.Message);
    }

    [Fact]
    public void An_order_cancelled_at_the_exchange_leaves_the_platform_at_the_next_check()
    {
        var connection = Trading();
        var account = fixture.Server.Trading.TryGetAccount(ApiKey, out var a) ? a : null;
        var placed = Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
        {
            Symbol = connection.BusinessObjects.GetSymbol("BTCUSDT"), Account = connection.BusinessObjects.Accounts.Single(), Side = Side.Sell,
            OrderTypeId = OrderType.Limit, Price = 31000, Quantity = 0.01, TimeInForce = TimeInForce.GTC,
        });
        Assert.Equal(TradingOperationResultStatus.Success, placed.Status);
        SpotFixture.WaitFor(() => Core.Instance.GetOrderById(placed.OrderId, connection.Id) != null, "the order");

        // Cancelled by another client of the account: the open orders no longer list it, and the order's own query
        // says it ended, so the vendor closes it.
        fixture.Server.Trading.CancelOrder(account, "spot", new Dictionary<string, string> { ["symbol"] = "BTCUSDT", ["orderId"] = placed.OrderId },
            DateTimeOffset.UtcNow.ToUnixTimeMilliseconds(), false);

        Assert.True(SpinWait.SpinUntil(() => Core.Instance.GetOrderById(placed.OrderId, connection.Id) == null, TimeSpan.FromSeconds(30)), "the order stayed");
        Assert.Contains("GET /api/v3/order", fixture.Server.Requests);
    }
}
