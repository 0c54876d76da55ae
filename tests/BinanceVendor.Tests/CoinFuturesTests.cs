using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace BinanceVendor.Tests;

/// <summary>
/// The COIN-M profile: its market data connection (the fixture's), and a trading connection (connection type "{냡}",
/// with keys) whose coin wallet holds 1 BTC and a long position of 300 BTCUSD_PERP contracts from 29000.
/// </summary>
[Collection(CoinFuturesCollection.Name)]
public sealed class CoinFuturesTests
{
    private const string ApiKey = "cm-trader", SecretKey = "cm-trader-secret";
    private static readonly object Gate = new();
    private static Connection trading;

    private readonly CoinFuturesFixture fixture;

    public CoinFuturesTests(CoinFuturesFixture fixture)
    {
        this.fixture = fixture;
    }

    private Connection Trading()
    {
        lock (Gate)
        {
            if (trading != null)
                return trading;

            var account = fixture.Server.Trading.AddAccount(ApiKey, SecretKey, new Dictionary<string, decimal> { ["BTC"] = 1m });
            var position = fixture.Server.Position(account, "BTCUSD_PERP");
            (position.Amount, position.EntryPrice) = (300m, 29000m);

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
    public void Connects_and_lists_the_coin_contracts()
    {
        var symbols = fixture.Connection.BusinessObjects.Symbols;
        var perp = Assert.Single(symbols);
        Assert.Equal("BTCUSD_PERP", perp.Id);
        Assert.Contains("GET /dapi/v1/exchangeInfo", fixture.Server.Requests);
        Assert.Contains("GET /dapi/v1/premiumIndex", fixture.Server.Requests);
        Assert.Equal(PingEnum.Connected, fixture.Connection.Ping().State);
        Assert.Contains("GET /dapi/v1/ping", fixture.Server.Requests);
    }

    // The contract filter compares the contract status with hidden strings: the exchange's own text ("TRADING") is not
    // their marker, so a server that reports it leaves the profile without contracts.
    [Fact]
    public void Contracts_whose_status_is_not_the_hidden_text_are_not_listed()
    {
        fixture.Server.CoinContractStatus = "TRADING";
        try
        {
            var connection = fixture.Connect(new List<SettingItem>());
            Assert.Empty(connection.BusinessObjects.Symbols.Where(s => s.ConnectionId == connection.Id));
            connection.Disconnect();
        }
        finally
        {
            fixture.Server.CoinContractStatus = "{넌넍}";
        }
    }

    [Fact]
    public void Loads_the_contracts_history_bars()
    {
        var perp = fixture.Connection.BusinessObjects.GetSymbol("BTCUSD_PERP");
        var to = new DateTime(2026, 12, 1, 8, 0, 0, DateTimeKind.Utc);

        var bars = perp.GetHistory(Period.HOUR4, to.AddHours(-16), to).Cast<HistoryItemBar>().ToArray();

        Assert.Equal(5, bars.Length);
        Assert.Contains("GET /dapi/v1/klines", fixture.Server.Requests);
        Assert.Contains("GET /dapi/v1/fundingRate", fixture.Server.Requests);
    }

    [Fact]
    public void Lists_the_coin_account_and_its_open_position()
    {
        var connection = Trading();

        Assert.Single(connection.BusinessObjects.Accounts);
        Assert.Contains("GET /dapi/v1/account", fixture.Server.Requests);
        Assert.Contains("POST /dapi/v1/listenKey", fixture.Server.Requests);
        SpotFixture.WaitFor(() => Core.Instance.Positions.Any(p => p.ConnectionId == connection.Id && p.Symbol.Id == "BTCUSD_PERP"), "the position");
        var position = Core.Instance.Positions.Single(p => p.ConnectionId == connection.Id && p.Symbol.Id == "BTCUSD_PERP");
        Assert.Equal((Side.Buy, 300d, 29000d), (position.Side, position.Quantity, position.OpenPrice));
    }

    // Inverse contracts: n contracts of 100 USD from 29000 to the mark price 30000 gain n x 100 x (1/29000 - 1/30000) BTC,
    // in the base coin (a linear reckoning would give n x 100000 USD).
    [Fact]
    public void The_positions_profit_is_reckoned_in_coin()
    {
        var connection = Trading();
        SpotFixture.WaitFor(() => Core.Instance.Positions.Any(p => p.ConnectionId == connection.Id && p.Symbol.Id == "BTCUSD_PERP"), "the position");
        var position = Core.Instance.Positions.Single(p => p.ConnectionId == connection.Id && p.Symbol.Id == "BTCUSD_PERP");

        var pnl = Core.Instance.CalculatePnL(new PnLRequestParameters
        {
            Account = position.Account, Symbol = position.Symbol, PositionId = position.Id, Quantity = position.Quantity,
            Side = position.Side, OpenPrice = position.OpenPrice, ClosePrice = 30000,
        });

        Assert.Equal("BTC", pnl.GrossPnL.AssetID);
        Assert.Equal(position.Quantity * 100 * (1 / 29000d - 1 / 30000d), pnl.GrossPnL.Value, 9);
    }

    [Fact]
    public void Places_and_cancels_a_contract_limit_order()
    {
        var connection = Trading();
        var perp = connection.BusinessObjects.GetSymbol("BTCUSD_PERP");

        var placed = Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
        {
            Symbol = perp, Account = connection.BusinessObjects.Accounts.Single(), Side = Side.Buy, OrderTypeId = OrderType.Limit,
            Price = 29500, Quantity = 10, TimeInForce = TimeInForce.GTC,
        });
        Assert.Equal(TradingOperationResultStatus.Success, placed.Status);
        SpotFixture.WaitFor(() => Core.Instance.GetOrderById(placed.OrderId, connection.Id) != null, "the order");
        var order = Core.Instance.GetOrderById(placed.OrderId, connection.Id);
        Assert.Equal((29500d, 10d, Side.Buy), (order.Price, order.TotalQuantity, order.Side));
        fixture.Server.Trading.TryGetAccount(ApiKey, out var account);
        Assert.Single(fixture.Server.Trading.OpenOrders(account, "dapi", false, "BTCUSD_PERP"));

        var cancelled = Core.Instance.CancelOrder(new CancelOrderRequestParameters { Order = order });
        Assert.Equal(TradingOperationResultStatus.Success, cancelled.Status);
        SpotFixture.WaitFor(() => Core.Instance.GetOrderById(placed.OrderId, connection.Id) == null, "the order to leave");
        Assert.Empty(fixture.Server.Trading.OpenOrders(account, "dapi", false, "BTCUSD_PERP"));
        Assert.Contains("DELETE /dapi/v1/order", fixture.Server.Requests);
    }

    // Branch: a COIN-M contract's calculator reckons the margin in coin, contracts x contract size / price / leverage:
    // 10 contracts of 100 USD at 30000 with leverage 20 take 1/600 BTC.
    [Fact]
    public void The_order_entrys_balance_calculator_gives_a_contracts_margin_in_coin()
    {
        var connection = Trading();
        var perp = connection.BusinessObjects.GetSymbol("BTCUSD_PERP");
        SpotFixture.WaitFor(() => perp.AdditionalInfo?.TryGetItem("{낭낳}", out _) == true, "the contract's leverage");

        using var calculator = connection.OrderTypes.First().BalanceCalculatorFactory.Invoke(perp, connection.BusinessObjects.Accounts.Single());
        calculator.Populate(Array.Empty<SettingItem>(), new PlaceOrderRequestParameters
        {
            Symbol = perp, Account = connection.BusinessObjects.Accounts.Single(), Side = Side.Buy, OrderTypeId = OrderType.Limit, Price = 30000, Quantity = 10,
        });

        Assert.Equal(10 * 100 / 30000d / 20, Assert.IsAssignableFrom<MultiAssetBalanceCalculator>(calculator).Total, 12);
    }

    // 10000 contracts of 100 USD at 30000 with leverage 20 need 1.67 BTC of margin; the wallet holds 1 BTC.
    [Fact]
    public void An_order_beyond_the_free_coin_margin_fails_with_the_exchanges_message()
    {
        var connection = Trading();

        var placed = Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
        {
            Symbol = connection.BusinessObjects.GetSymbol("BTCUSD_PERP"), Account = connection.BusinessObjects.Accounts.Single(), Side = Side.Buy,
            OrderTypeId = OrderType.Limit, Price = 30000, Quantity = 10000, TimeInForce = TimeInForce.GTC,
        });

        Assert.Equal(TradingOperationResultStatus.Failure, placed.Status);
        Assert.Contains("Margin is insufficient", placed.Message);
    }

    // A sell of 100 contracts crossing the book fills; the account stream's update moves the position to 200.
    [Fact]
    public void A_fill_reduces_the_position_the_account_stream_brings()
    {
        var connection = Trading();
        SpotFixture.WaitFor(() => Core.Instance.Positions.Any(p => p.ConnectionId == connection.Id && p.Symbol.Id == "BTCUSD_PERP"), "the position");

        var placed = Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
        {
            Symbol = connection.BusinessObjects.GetSymbol("BTCUSD_PERP"), Account = connection.BusinessObjects.Accounts.Single(), Side = Side.Sell,
            OrderTypeId = OrderType.Limit, Price = 29000, Quantity = 100, TimeInForce = TimeInForce.GTC,
        });
        Assert.Equal(TradingOperationResultStatus.Success, placed.Status);

        SpotFixture.WaitFor(() => Core.Instance.Positions.Any(p => p.ConnectionId == connection.Id && p.Symbol.Id == "BTCUSD_PERP" && p.Quantity == 200), "the reduced position");
    }
}
