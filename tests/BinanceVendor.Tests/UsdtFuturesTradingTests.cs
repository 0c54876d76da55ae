using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace BinanceVendor.Tests;

/// <summary>
/// The USDT-M profile ("{낫}") as a trading connection (its connection type the trading item "{냡}", with an API key
/// and secret): a second connection on the collection's replacement exchange, whose futures account holds 10000 USDT
/// and a long position of 0.5 BTCUSDT from 29000.
/// </summary>
[Collection(UsdtFuturesCollection.Name)]
public sealed class UsdtFuturesTradingTests
{
    private const string ApiKey = "um-trader", SecretKey = "um-trader-secret";
    private static readonly object Gate = new();
    private static Connection trading;

    private readonly UsdtFuturesFixture fixture;

    public UsdtFuturesTradingTests(UsdtFuturesFixture fixture)
    {
        this.fixture = fixture;
    }

    private Connection Trading()
    {
        lock (Gate)
        {
            if (trading != null)
                return trading;

            var account = fixture.Server.Trading.AddAccount(ApiKey, SecretKey, new Dictionary<string, decimal> { ["USDT"] = 10000m });
            var position = fixture.Server.Position(account, "BTCUSDT");
            (position.Amount, position.EntryPrice) = (0.5m, 29000m);

            var tradingItem = new SelectItem("{냡}", "{냡}");
            var settings = new List<SettingItem>
            {
                new SettingItemGroup("{냧}", new List<SettingItem>
                {
                    new SettingItemRadioLocalized(Vendor.CONNECTION, tradingItem, new List<SelectItem> { new("{냤}", "{냤}"), tradingItem }, 0),
                    new SettingItemString("{넌냉}", ApiKey, 0),
                    new SettingItemPassword("{넌넆}", new PasswordHolder(SecretKey, false, null), 0),
                }, 0),
            };
            return trading = fixture.Connect(settings);
        }
    }

    [Fact]
    public void Lists_the_futures_account_and_its_open_position()
    {
        var connection = Trading();

        Assert.Single(connection.BusinessObjects.Accounts);
        Assert.Contains("GET /fapi/v2/account", fixture.Server.Requests);
        Assert.Contains("POST /fapi/v1/listenKey", fixture.Server.Requests);

        SpotFixture.WaitFor(() => Core.Instance.Positions.Any(p => p.ConnectionId == connection.Id && p.Symbol.Id == "BTCUSDT"), "the position");
        var position = Core.Instance.Positions.Single(p => p.ConnectionId == connection.Id && p.Symbol.Id == "BTCUSDT");
        Assert.Equal(("BTCUSDT", Side.Buy, 0.5, 29000d), (position.Symbol.Id, position.Side, position.Quantity, position.OpenPrice));
    }

    // Linear contracts (the delivery margin calculator): a buy of 2 BTCUSDT from 29000 to 30000 gains 2 x 1000 (the settlement
    // asset is a hidden string: its marker).
    [Fact]
    public void A_trades_profit_is_the_price_move_times_the_quantity()
    {
        var connection = Trading();

        var pnl = Core.Instance.CalculatePnL(new PnLRequestParameters
        {
            Account = connection.BusinessObjects.Accounts.Single(), Symbol = connection.BusinessObjects.GetSymbol("BTCUSDT"), Quantity = 2,
            Side = Side.Buy, OpenPrice = 29000, ClosePrice = 30000,
        });

        Assert.Equal(("{낒넍}", 2000d), (pnl.NetPnL.AssetID, pnl.NetPnL.Value));
    }

    [Fact]
    public void Places_and_cancels_a_futures_limit_order()
    {
        var connection = Trading();
        var eth = connection.BusinessObjects.GetSymbol("ETHUSDT");

        var placed = Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
        {
            Symbol = eth, Account = connection.BusinessObjects.Accounts.Single(), Side = Side.Sell, OrderTypeId = OrderType.Limit,
            Price = 2100, Quantity = 1, TimeInForce = TimeInForce.GTC,
        });
        Assert.Equal(TradingOperationResultStatus.Success, placed.Status);
        SpotFixture.WaitFor(() => Core.Instance.GetOrderById(placed.OrderId, connection.Id) != null, "the order");
        var order = Core.Instance.GetOrderById(placed.OrderId, connection.Id);
        Assert.Equal((2100d, 1d, Side.Sell), (order.Price, order.TotalQuantity, order.Side));
        fixture.Server.Trading.TryGetAccount(ApiKey, out var account);
        Assert.Equal("NEW", fixture.Server.Trading.OpenOrders(account, "um", false, "ETHUSDT").Single().Status);

        var cancelled = Core.Instance.CancelOrder(new CancelOrderRequestParameters { Order = order });
        Assert.Equal(TradingOperationResultStatus.Success, cancelled.Status);
        SpotFixture.WaitFor(() => Core.Instance.GetOrderById(placed.OrderId, connection.Id) == null, "the order to leave");
        Assert.Empty(fixture.Server.Trading.OpenOrders(account, "um", false, "ETHUSDT"));
        Assert.Contains("DELETE /fapi/v1/order", fixture.Server.Requests);
    }

    // Job: the order entry's balance calculator (its order type's factory: the vendor's USDT-M futures calculator) gives
    // an order's initial margin, price x quantity / leverage: 0.5 BTC at 30000 with leverage 20 takes 750 USDT.
    [Fact]
    public void The_order_entrys_balance_calculator_gives_the_orders_initial_margin()
    {
        var connection = Trading();
        var btc = connection.BusinessObjects.GetSymbol("BTCUSDT");
        SpotFixture.WaitFor(() => btc.AdditionalInfo?.TryGetItem("{낭낳}", out _) == true, "the symbol's leverage");

        using var calculator = connection.OrderTypes.First().BalanceCalculatorFactory.Invoke(btc, connection.BusinessObjects.Accounts.Single());
        calculator.Populate(Array.Empty<SettingItem>(), new PlaceOrderRequestParameters
        {
            Symbol = btc, Account = connection.BusinessObjects.Accounts.Single(), Side = Side.Buy, OrderTypeId = OrderType.Limit, Price = 30000, Quantity = 0.5,
        });

        Assert.Equal(750, Assert.IsAssignableFrom<MultiAssetBalanceCalculator>(calculator).Total, 9);
    }

    [Fact]
    public void An_order_beyond_the_free_margin_fails_with_the_exchanges_message()
    {
        var connection = Trading();

        // 10 BTC at 30000 with leverage 20 needs 15000 USDT of margin; the account has less free.
        var placed = Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
        {
            Symbol = connection.BusinessObjects.GetSymbol("BTCUSDT"), Account = connection.BusinessObjects.Accounts.Single(), Side = Side.Buy,
            OrderTypeId = OrderType.Limit, Price = 30000, Quantity = 10, TimeInForce = TimeInForce.GTC,
        });

        Assert.Equal(TradingOperationResultStatus.Failure, placed.Status);
        Assert.Contains("Margin is insufficient", placed.Message);
    }

    [Fact]
    public void A_filled_market_order_opens_a_position_the_account_stream_brings()
    {
        var connection = Trading();

        var placed = Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
        {
            Symbol = connection.BusinessObjects.GetSymbol("ETHUSDT"), Account = connection.BusinessObjects.Accounts.Single(), Side = Side.Sell,
            OrderTypeId = OrderType.Limit, Price = 1990, Quantity = 2, TimeInForce = TimeInForce.GTC,
        });
        Assert.Equal(TradingOperationResultStatus.Success, placed.Status);

        // The sell crosses the book and fills at the best bid; the exchange's account update reaches the platform.
        SpotFixture.WaitFor(() => Core.Instance.Positions.Any(p => p.ConnectionId == connection.Id && p.Symbol.Id == "ETHUSDT"), "the ETH position");
        var position = Core.Instance.Positions.Single(p => p.ConnectionId == connection.Id && p.Symbol.Id == "ETHUSDT");
        Assert.Equal((Side.Sell, 2d, 1999.99), (position.Side, position.Quantity, position.OpenPrice));

        // The account the update re-sends (the futures account worker's) is the one the position belongs to: one
        // account, holding the wallet.
        var account = Assert.Single(connection.BusinessObjects.Accounts);
        Assert.Equal((account.Id, 10000d), (position.Account.Id, account.Balance));
    }
}
