using TradingPlatform.BusinessLayer;

namespace KuCoinVendor.Tests;

/// <summary>Futures trading of a keyed connection with only the futures market on, behind the guard.</summary>
[Collection(KuCoinCollection.Name)]
public sealed class FuturesTradingTests
{
    private readonly KuCoinFixture fixture;

    public FuturesTradingTests(KuCoinFixture fixture) => this.fixture = fixture;

    [Fact]
    public void PlacesCancelsAndFillsContracts_PositionFollowsTheFeed()
    {
        var connection = BehindGuardKuCoinVendor.CreateConnection(string.Empty, fixture.Server.HttpUrl, KuCoinFixture.ApiKey, KuCoinFixture.Secret, KuCoinFixture.Passphrase);
        var connected = connection.Connect();
        Assert.True(connected.Success, connected.Message);
        try
        {
            var symbol = connection.BusinessObjects.GetSymbol("XBTUSDTM");
            var account = connection.BusinessObjects.Accounts.Single();
            fixture.WaitFor(() => fixture.Server.IsSubscribed("/contractMarket/tradeOrders") && fixture.Server.IsSubscribed("/contract/position:XBTUSDTM"), "the futures private topics");
            Order Place(Side side, double price)
            {
                var placed = Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
                {
                    Symbol = symbol, Account = account, Side = side, OrderTypeId = OrderType.Limit, Price = price, Quantity = 3, TimeInForce = TimeInForce.GTC
                });
                Assert.Equal(TradingOperationResultStatus.Success, placed.Status);
                fixture.WaitFor(() => Core.Instance.GetOrderById(placed.OrderId, connection.Id) != null, "the order");
                return Core.Instance.GetOrderById(placed.OrderId, connection.Id);
            }

            var wallet = Assert.IsType<CryptoAccount>(account).Balances.Single(b => b.AssetId == "USDT/contractAccount/wallet");
            var available = wallet.AvailableBalance;
            var buy = Place(Side.Buy, 40000);
            fixture.Server.Fill(buy.Id, 40000, 3);
            fixture.WaitFor(() => connection.BusinessObjects.Positions.Any(), "the position");
            var position = connection.BusinessObjects.Positions.Single();
            Assert.Equal(("XBTUSDTM", Side.Buy, 3d, 40000d), (position.Symbol?.Id, position.Side, position.Quantity, position.OpenPrice));
            Assert.Null(Core.Instance.GetOrderById(buy.Id, connection.Id));

            var sell = Place(Side.Sell, 41000);
            Assert.Equal(TradingOperationResultStatus.Success, Core.Instance.CancelOrder(new CancelOrderRequestParameters { Order = sell }).Status);
            Assert.False(fixture.Server.Orders.Single(o => o.Id == sell.Id).Active);

            sell = Place(Side.Sell, 41000);
            fixture.Server.Fill(sell.Id, 41000, 3);
            fixture.WaitFor(() => !connection.BusinessObjects.Positions.Any(), "the position to close");
            // Fault: closing released the margin but booked no profit: 3 contracts of 0.001 from 40000 to 41000 make 3 USDT.
            fixture.WaitFor(() => wallet.AvailableBalance == available + 3, "the closed trade's profit in the wallet");
        }
        finally
        {
            connection.Disconnect();
        }
    }

    // Futures balances: the wallet of each contract's margin currency (XBT for the inverse XBTMH25) reaches the core's
    // account beside the spot ones, and follows the futures wallet topic.
    [Fact]
    public void FuturesWalletBalancesReachTheAccount_AndFollowTheWalletTopic()
    {
        var connection = BehindGuardKuCoinVendor.CreateConnection(string.Empty, fixture.Server.HttpUrl, KuCoinFixture.ApiKey, KuCoinFixture.Secret, KuCoinFixture.Passphrase);
        var connected = connection.Connect();
        Assert.True(connected.Success, connected.Message);
        try
        {
            var account = Assert.IsType<CryptoAccount>(connection.BusinessObjects.Accounts.Single());
            Assert.Equal(0.02, account.Balances.Single(b => b.AssetId == "XBT/contractAccount/wallet").TotalBalance);
            var usdt = account.Balances.Single(b => b.AssetId == "USDT/contractAccount/wallet");
            Assert.Equal((510d, 400d, 110d, 500d), (usdt.TotalBalance, usdt.AvailableBalance, usdt.ReservedBalance, usdt.Equity));

            fixture.WaitFor(() => fixture.Server.IsSubscribed("/contractAccount/wallet"), "the wallet topic");
            fixture.Server.SetFuturesAccount("USDT", 500, 300, 150, 10);
            fixture.WaitFor(() => usdt.AvailableBalance == 300, "the wallet change");
            Assert.Equal((510d, 210d), (usdt.TotalBalance, usdt.ReservedBalance));
        }
        finally
        {
            connection.Disconnect();
        }
    }

    // Fault: a futures fill moved only the position; the wallet kept its available balance. A market sell of 4 SOLUSDTM
    // (0.1 each) at 150.58, leverage 1, holds 60.232 of the 760 available as the position's margin.
    [Fact]
    public void FuturesFillHoldsThePositionsMargin_OutOfTheAvailableBalance()
    {
        using var server = new KuCoinServer.KuCoinTestServer(KuCoinFixture.ApiKey, KuCoinFixture.Secret, KuCoinFixture.Passphrase);
        server.AddContract("SOLUSDTM", "SOL", "USDT", 0.1, 1, 0.01, 1000000);
        server.AddTrade("SOLUSDTM", DateTime.UtcNow, 150.58, 1, "buy");
        server.SetFuturesAccount("USDT", 815, 760, 0, 0);
        var connection = BehindGuardKuCoinVendor.CreateConnection(string.Empty, server.HttpUrl, KuCoinFixture.ApiKey, KuCoinFixture.Secret, KuCoinFixture.Passphrase);
        var connected = connection.Connect();
        Assert.True(connected.Success, connected.Message);
        try
        {
            var account = Assert.IsType<CryptoAccount>(connection.BusinessObjects.Accounts.Single());
            fixture.WaitFor(() => server.IsSubscribed("/contractAccount/wallet"), "the wallet topic");
            var placed = Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
            {
                Symbol = connection.BusinessObjects.GetSymbol("SOLUSDTM"), Account = account, Side = Side.Sell, OrderTypeId = OrderType.Market, Quantity = 4, TimeInForce = TimeInForce.GTC
            });
            Assert.Equal(TradingOperationResultStatus.Success, placed.Status);
            var usdt = account.Balances.Single(b => b.AssetId == "USDT/contractAccount/wallet");
            fixture.WaitFor(() => usdt.AvailableBalance != 760, "the wallet change");
            Assert.Equal(699.768, usdt.AvailableBalance);
        }
        finally
        {
            connection.Disconnect();
        }
    }

    // Error path: the exchange refuses a margin currency's wallet, so the futures connection fails with its message.
    [Fact]
    public void RefusedFuturesWalletFailsTheConnection()
    {
        using var server = new KuCoinServer.KuCoinTestServer(KuCoinFixture.ApiKey, KuCoinFixture.Secret, KuCoinFixture.Passphrase);
        server.AddContract("ETHUSDTM", "ETH", "USDT", 0.01, 1, 0.01, 1000000);
        var result = BehindGuardKuCoinVendor.CreateConnection(string.Empty, server.HttpUrl, KuCoinFixture.ApiKey, KuCoinFixture.Secret, KuCoinFixture.Passphrase).Connect();
        Assert.False(result.Success);
        Assert.Contains("100001", result.Message);
    }
}
