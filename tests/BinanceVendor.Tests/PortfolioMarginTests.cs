using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace BinanceVendor.Tests;

/// <summary>
/// The COIN-M profile's portfolio-margin mode: a trading connection whose mode setting ("{냪}" in "{냧}") holds the
/// hidden value's marker "{냸}", on the server's /papi routes; its COIN-M wallet holds 1 BTC and a long position of 300
/// BTCUSD_PERP contracts from 29000.
/// </summary>
[Collection(CoinFuturesCollection.Name)]
public sealed class PortfolioMarginTests
{
    private const string ApiKey = "pm-trader", SecretKey = "pm-trader-secret";
    private static readonly object Gate = new();
    private static Connection trading;

    private readonly CoinFuturesFixture fixture;

    public PortfolioMarginTests(CoinFuturesFixture fixture)
    {
        this.fixture = fixture;
    }

    private Connection Trading()
    {
        lock (Gate)
            return trading ??= Connect(ApiKey, SecretKey);
    }

    /// <summary>A portfolio-margin connection of its own account (1 BTC, 300 contracts long from 29000) with these keys.</summary>
    private Connection Connect(string apiKey, string secretKey)
    {
        var account = fixture.Server.Trading.AddAccount(apiKey, secretKey, new Dictionary<string, decimal> { ["BTC"] = 1m });
        var position = fixture.Server.Position(account, "BTCUSD_PERP");
        (position.Amount, position.EntryPrice) = (300m, 29000m);

        var tradingItem = new SelectItem("{냡}", "{냡}");
        var settings = new List<SettingItem>
        {
            new SettingItemGroup("{냧}", new List<SettingItem>
            {
                new SettingItemRadioLocalized(Vendor.CONNECTION, tradingItem, new List<SelectItem> { new("{냤}", "{냤}"), tradingItem }, 0),
                new SettingItemString("{넌냉}", apiKey, 0),
                new SettingItemPassword("{넌넆}", new PasswordHolder(secretKey, false, null), 0),
                new SettingItemString("{냪}", "{냸}", 0),
            }, 0),
        };
        return fixture.Connect(settings);
    }

    // The unified account's figures are the exchange's, in USD: its total available balance is the account item "{낭냔}".
    [Fact]
    public void Shows_the_unified_accounts_total_available_balance()
    {
        var connection = Trading();

        Assert.Contains("GET /papi/v1/account", fixture.Server.Requests);
        Assert.Contains("GET /papi/v1/balance", fixture.Server.Requests);
        fixture.Server.Trading.TryGetAccount(ApiKey, out var serverAccount);
        double Expected() => double.Parse(fixture.Server.PmAccount(serverAccount)["totalAvailableBalance"].ToString(), System.Globalization.CultureInfo.InvariantCulture);
        var account = connection.BusinessObjects.Accounts.Single();
        SpotFixture.WaitFor(() => account.AdditionalInfo?.TryGetItem("{낭냔}", out var item) == true && item.Value is double value && Math.Abs(value - Expected()) < 1e-6, "the total available balance");
    }

    // A closing order of the position (one that carries its id, as the positions panel's take-profit does) goes through
    // the portfolio-margin close worker: a reduce-only order of the position's size. Its side and type are the client's
    // hidden names; the server takes the sell side's marker "{낭냆}" as the sell it stands for.
    [Fact]
    public void Closes_the_position_with_a_reduce_only_order_of_its_size()
    {
        var connection = Trading();
        fixture.Server.Trading.SideNames["{낭냆}"] = "SELL";
        SpotFixture.WaitFor(() => Core.Instance.Positions.Any(p => p.ConnectionId == connection.Id && p.Symbol.Id == "BTCUSD_PERP"), "the position");
        var position = Core.Instance.Positions.Single(p => p.ConnectionId == connection.Id && p.Symbol.Id == "BTCUSD_PERP");

        var placed = Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
        {
            Symbol = position.Symbol, Account = position.Account, Side = Side.Sell, OrderTypeId = OrderType.Limit, Price = 31000,
            Quantity = position.Quantity, PositionId = position.Id, TimeInForce = TimeInForce.GTC,
        });

        Assert.Equal(TradingOperationResultStatus.Success, placed.Status);
        fixture.Server.Trading.TryGetAccount(ApiKey, out var account);
        var close = Assert.Single(fixture.Server.Trading.OpenOrders(account, "cm", true, "BTCUSD_PERP"));
        Assert.Equal(("SELL", 300m, 31000m, true), (close.Side, close.Quantity, close.StopPrice, close.ReduceOnly));
    }

    // A plain order on the /papi COIN-M route that crosses the book fills and moves the account's COIN-M position; the
    // exchange's account update (its events route "fs" the vendor compares with a hidden string: the test gives its
    // marker) brings the reduced position. On an account of its own.
    [Fact]
    public void A_fill_reduces_the_position_the_account_stream_brings()
    {
        fixture.Server.PortfolioEventsRoute = "{냎넀}";
        var connection = Connect("pm-filler", "pm-filler-secret");
        try
        {
            SpotFixture.WaitFor(() => Core.Instance.Positions.Any(p => p.ConnectionId == connection.Id && p.Symbol.Id == "BTCUSD_PERP"), "the position");

            var placed = Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
            {
                Symbol = connection.BusinessObjects.GetSymbol("BTCUSD_PERP"), Account = connection.BusinessObjects.Accounts.Single(), Side = Side.Sell,
                OrderTypeId = OrderType.Limit, Price = 29000, Quantity = 100, TimeInForce = TimeInForce.GTC,
            });
            Assert.True(placed.Status == TradingOperationResultStatus.Success, placed.Message);

            SpotFixture.WaitFor(() => Core.Instance.Positions.Any(p => p.ConnectionId == connection.Id && p.Symbol.Id == "BTCUSD_PERP" && p.Quantity == 200), "the reduced position");
        }
        finally
        {
            connection.Disconnect();
        }
    }
}
