using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace BinanceVendor.Tests;

/// <summary>
/// The margin profile ("{냩}", on the spot builder's endpoints, so on the spot collection's replacement exchange): its
/// market data connection lists the cross margin pairs; as a trading connection (connection type "{냡}", with keys) its
/// margin account holds 10000 USDT and 1 BTC, its stream subscribed with a listen token; auto-borrowing is on.
/// </summary>
[Collection(SpotCollection.Name)]
public sealed class MarginTests
{
    private const string Profile = "{냩}", ApiKey = "margin-trader", SecretKey = "margin-trader-secret";
    private static readonly object Gate = new();
    private static Connection marketData, trading;

    private readonly SpotFixture fixture;

    public MarginTests(SpotFixture fixture)
    {
        this.fixture = fixture;
    }

    private Connection Connect(IList<SettingItem> settings)
    {
        var info = Core.Instance.Connections.ConnectionsInfo.Single(i => i.VendorName == "{냇}" && i.Name == Profile);
        var connection = Core.Instance.Connections.CreateConnection(info, settings ?? info.Settings);
        var result = connection.Connect();
        Assert.True(result.Success, result.Message + " | " + string.Join(", ", fixture.Server.Requests.TakeLast(6)));
        return connection;
    }

    private Connection Trading()
    {
        lock (Gate)
        {
            if (trading != null)
                return trading;

            return trading = Connect(ApiKey, SecretKey);
        }
    }

    /// <summary>A margin trading connection of its own account (10000 USDT and 1 BTC at the exchange) with these keys.</summary>
    private Connection Connect(string apiKey, string secretKey)
    {
        fixture.Server.Trading.AddAccount(apiKey, secretKey, new Dictionary<string, decimal> { ["USDT"] = 10000m, ["BTC"] = 1m });
        낗.SpotVendorBuilder.UserDataWssEndpoint = fixture.Server.WsApiAddress;
        var tradingItem = new SelectItem("{냡}", "{냡}");
        return Connect(new List<SettingItem>
        {
            new SettingItemGroup("{냧}", new List<SettingItem>
            {
                new SettingItemRadioLocalized(Vendor.CONNECTION, tradingItem, new List<SelectItem> { new("{냤}", "{냤}"), tradingItem }, 0),
                new SettingItemString("{넌냉}", apiKey, 0),
                new SettingItemPassword("{넌넆}", new PasswordHolder(secretKey, false, null), 0),
            }, 0),
            new SettingItemGroup("{넑}", new List<SettingItem> { new SettingItemBoolean("{냗}", true, 0) }, 0), // auto-borrowing on
        });
    }

    // Only symbols on cross margin (or isolated margin) are listed: ETHUSDT and the COIN-M contract are not.
    [Fact]
    public void Connects_and_lists_the_cross_margin_pairs()
    {
        lock (Gate)
            marketData ??= Connect(null);

        Assert.Equal(new[] { "BTCUSDT" }, marketData.BusinessObjects.Symbols.Where(s => s.ConnectionId == marketData.Id).Select(s => s.Id).ToArray());
        Assert.Contains("GET /sapi/v1/margin/allPairs", fixture.Server.Requests);
    }

    [Fact]
    public void Lists_the_margin_account_on_its_listen_token_stream()
    {
        var connection = Trading();

        var account = Assert.Single(connection.BusinessObjects.Accounts);
        Assert.Contains(account.AdditionalInfo, i => i.Id == "{MarginAccountMarkerId}");
        Assert.Contains("GET /sapi/v1/margin/account", fixture.Server.Requests);
        Assert.Contains("GET /sapi/v1/margin/isolated/account", fixture.Server.Requests);
        Assert.Contains("POST /sapi/v1/userListenToken", fixture.Server.Requests);
    }

    [Fact]
    public void Places_and_cancels_a_margin_limit_order()
    {
        var connection = Trading();

        var placed = Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
        {
            Symbol = connection.BusinessObjects.GetSymbol("BTCUSDT"), Account = connection.BusinessObjects.Accounts.Single(), Side = Side.Buy,
            OrderTypeId = OrderType.Limit, Price = 29000, Quantity = 0.1, TimeInForce = TimeInForce.GTC,
        });
        Assert.Equal(TradingOperationResultStatus.Success, placed.Status);
        SpotFixture.WaitFor(() => Core.Instance.GetOrderById(placed.OrderId, connection.Id) != null, "the order");
        var order = Core.Instance.GetOrderById(placed.OrderId, connection.Id);
        fixture.Server.Trading.TryGetAccount(ApiKey, out var account);
        Assert.Single(fixture.Server.Trading.OpenOrders(account, "margin", false, "BTCUSDT"));

        var cancelled = Core.Instance.CancelOrder(new CancelOrderRequestParameters { Order = order });
        Assert.Equal(TradingOperationResultStatus.Success, cancelled.Status);
        SpotFixture.WaitFor(() => Core.Instance.GetOrderById(placed.OrderId, connection.Id) == null, "the order to leave");
        Assert.Empty(fixture.Server.Trading.OpenOrders(account, "margin", false, "BTCUSDT"));
        Assert.Contains("DELETE /sapi/v1/margin/order", fixture.Server.Requests);
    }

    // A fill at the exchange moves the platform's margin balances: the exchange pushes the balances after it on the
    // account's listen-token stream (outboundAccountPosition), from which the vendor updates its account. On an account
    // of its own; a spot trading connection of another account on the same user-data address gets its own fill's
    // balances too (the trading connections of one address shared one stream manager, whose adapter the first one made
    // with its kind and secret key: the other's subscription went out wrong and its stream got nothing).
    [Fact]
    public void A_margin_market_buy_moves_the_platforms_balances()
    {
        fixture.Server.Trading.AddAccount("spot-neighbour", "spot-neighbour-secret", new Dictionary<string, decimal> { ["USDT"] = 10000m, ["BTC"] = 1m });
        var info = Core.Instance.Connections.ConnectionsInfo.Single(i => i.VendorName == "{냇}" && i.Name == "{넁}");
        var spot = Core.Instance.Connections.CreateConnection(info, new List<SettingItem>
        {
            new SettingItemGroup("{냧}", new List<SettingItem>
            {
                new SettingItemString("{넌냉}", "spot-neighbour", 0),
                new SettingItemPassword("{넌넆}", new PasswordHolder("spot-neighbour-secret", false, null), 0),
            }, 0),
        });
        var connection = Connect("margin-buyer", "margin-buyer-secret");
        Assert.True(spot.Connect().Success);
        try
        {
            foreach (var (c, key) in new[] { (connection, "margin-buyer"), (spot, "spot-neighbour") })
            {
                var account = (CryptoAccount)c.BusinessObjects.Accounts.Single();
                var placed = Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
                {
                    Symbol = c.BusinessObjects.GetSymbol("BTCUSDT"), Account = account, Side = Side.Buy, OrderTypeId = OrderType.Market,
                    Quantity = 0.01, TimeInForce = TimeInForce.IOC,
                });
                Assert.True(placed.Status == TradingOperationResultStatus.Success, placed.Message);

                fixture.Server.Trading.TryGetAccount(key, out var held);
                var usdt = (double)held.Balances["USDT"].Free;
                SpotFixture.WaitFor(() => account.TryGetAssetBalances("BTC", out var btc) && btc.TotalBalance == 1.01
                    && account.TryGetAssetBalances("USDT", out var quote) && quote.TotalBalance == usdt, key + "'s balances after the fill");
            }
        }
        finally
        {
            connection.Disconnect();
            spot.Disconnect();
        }
    }

    // A buy of 1 BTC at 29000 needs more USDT than the margin account holds (nothing is borrowed without the side effect).
    [Fact]
    public void A_margin_order_beyond_the_balance_fails_with_the_exchanges_message()
    {
        var connection = Trading();

        var placed = Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
        {
            Symbol = connection.BusinessObjects.GetSymbol("BTCUSDT"), Account = connection.BusinessObjects.Accounts.Single(), Side = Side.Buy,
            OrderTypeId = OrderType.Limit, Price = 29000, Quantity = 1, TimeInForce = TimeInForce.GTC,
        });

        Assert.Equal(TradingOperationResultStatus.Failure, placed.Status);
        Assert.Contains("insufficient balance", placed.Message);
    }

    // History loader (SymbolHistoryLoader over the per-symbol period loader 낙낛): the margin account's fills come back from myTrades, oldest first.
    [Fact]
    public void Loads_the_margin_trades_history_oldest_first()
    {
        var connection = Trading();
        var ids = new List<string>();
        for (var i = 0; i < 2; i++)
        {
            var placed = Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
            {
                Symbol = connection.BusinessObjects.GetSymbol("BTCUSDT"), Account = connection.BusinessObjects.Accounts.Single(), Side = Side.Buy,
                OrderTypeId = OrderType.Market, Quantity = 0.01, TimeInForce = TimeInForce.GTC,
            });
            Assert.Equal(TradingOperationResultStatus.Success, placed.Status);
            ids.Add(placed.OrderId);
        }

        var trades = Core.Instance.GetTrades(new TradesHistoryRequestParameters { From = DateTime.UtcNow.AddHours(-1), To = DateTime.UtcNow.AddMinutes(1) }, connection.Id);

        Assert.Equal(ids, trades.Select(t => t.OrderId).ToList());
        Assert.Contains("GET /sapi/v1/margin/myTrades", fixture.Server.Requests);
    }

    // Auto-borrowing (the margin factory MarginMessageFactory asks its calculator MarginBalanceCalculator): a sell of more BTC than the account holds goes with the
    // borrowing side effect, and the exchange lends what the order lacks.
    [Fact]
    public void Auto_borrowing_borrows_what_a_margin_order_lacks()
    {
        var connection = Trading();
        fixture.Server.Trading.BorrowingSideEffects.Add("{낒냒}"); // the vendor's borrowing side effect is a hidden string: its marker
        fixture.Server.Trading.TryGetAccount(ApiKey, out var account);
        var held = account.Balances["BTC"].Free;

        var placed = Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
        {
            Symbol = connection.BusinessObjects.GetSymbol("BTCUSDT"), Account = connection.BusinessObjects.Accounts.Single(), Side = Side.Sell,
            OrderTypeId = OrderType.Limit, Price = 40000, Quantity = (double)held + 1, TimeInForce = TimeInForce.GTC,
            AdditionalParameters = new List<SettingItem> { new SettingItemString("{낒냍}", "{낒냉}"), new SettingItemString("{낒낖}", "{낒넊}") },
        });

        Assert.True(placed.Status == TradingOperationResultStatus.Success, placed.Message);
        Assert.Equal(1m, account.Balances["BTC"].Borrowed);
    }

    // Borrow and repay (the margin vendor's account operations, as the platform runs them): a loan of USDT raises the margin
    // account's free and owed USDT, repaying it takes both back.
    [Fact]
    public void Borrows_and_repays_through_the_account_operations()
    {
        var connection = Trading();
        fixture.Server.Trading.TryGetAccount(ApiKey, out var account);
        var usdt = account.Balances["USDT"];
        var before = (usdt.Free, usdt.Borrowed);

        RunOperation(connection, "{cBorrow}", 500);
        Assert.Equal((before.Free + 500, before.Borrowed + 500), (usdt.Free, usdt.Borrowed));

        RunOperation(connection, "{cRepay}", 500);
        Assert.Equal(before, (usdt.Free, usdt.Borrowed));
    }

    private static void RunOperation(Connection connection, string name, double amount)
    {
        var operation = connection.BusinessObjects.AccountOperations.Single(o => o.Name == name);
        var settings = operation.Settings.Select(s => s.GetCopy()).ToList();
        settings.GetItemByName("{cAsset}").Value = "USDT";
        settings.GetItemByName("{cAmount}").Value = amount;
        operation.Execute(settings);
    }

    // Loading the history again with ForceReload (a reload of the trades panel) brings the same fills back, not none.
    [Fact]
    public void Reloads_the_margin_trades_history()
    {
        var connection = Connect("margin-reloader", "margin-reloader-secret");
        try
        {
            var placed = Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
            {
                Symbol = connection.BusinessObjects.GetSymbol("BTCUSDT"), Account = connection.BusinessObjects.Accounts.Single(), Side = Side.Buy,
                OrderTypeId = OrderType.Market, Quantity = 0.01, TimeInForce = TimeInForce.GTC,
            });
            Assert.Equal(TradingOperationResultStatus.Success, placed.Status);
            var request = new TradesHistoryRequestParameters { From = DateTime.UtcNow.AddHours(-1), To = DateTime.UtcNow.AddMinutes(1) };
            Assert.Equal(new[] { placed.OrderId }, Core.Instance.GetTrades(request, connection.Id).Select(t => t.OrderId));

            request.ForceReload = true;

            Assert.Equal(new[] { placed.OrderId }, Core.Instance.GetTrades(request, connection.Id).Select(t => t.OrderId));
        }
        finally
        {
            connection.Disconnect();
        }
    }
}
