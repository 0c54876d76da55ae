using ExchangeServers;
using TradingPlatform.BusinessLayer;

namespace WooXVendorTests;

/// <summary>
/// A connect the exchange refuses ends the vendor's own connect (the core's failed connect disconnects the vendor), so
/// the refused connection's stream listener doesn't keep the market stream of its address from the next connection.
/// </summary>
[Collection(WooXCollection.Name)]
public sealed class WooXRefusedConnectTests
{
    private readonly WooXFixture fixture;

    public WooXRefusedConnectTests(WooXFixture fixture)
    {
        this.fixture = fixture;
    }

    [Fact]
    public void AfterARefusedConnect_TheNextConnectionOfTheAddressGetsItsBookAndTrades()
    {
        // an exchange of its own, so that no other connection uses its market stream
        using var server = new WooXServer(WooXFixture.Protocol);
        server.AddSymbol(WooXFixture.Spot, 0.1, 0.0001, 0.0001, 100);
        server.AddToken("BTC", 8);
        server.AddToken("USDT", 6);
        server.AddApiKey("key-1", "secret-1");

        var refused = fixture.CreateConnection("app-1", "key-1", "wrong-secret", server);
        Assert.False(refused.Connect().Success);
        var connection = fixture.CreateConnection("app-1", "key-1", "secret-1", server);
        try
        {
            var result = connection.Connect();
            Assert.True(result.Success, result.Message);
            var spot = connection.BusinessObjects.GetSymbol(WooXFixture.Spot);
            Last last = null;
            DOMQuote dom = null;
            LastHandler onLast = (_, l) => last = l;
            Level2Handler onLevel2 = (_, _, book) => dom ??= book;
            server.SetBook(WooXFixture.Spot, new[] { new[] { 101.0, 2 } }, new[] { new[] { 100.0, 3 } }, 1000);
            spot.NewLast += onLast;
            spot.NewLevel2 += onLevel2;
            WooXFixture.WaitFor(() => server.SubscribersOf(WooXFixture.Spot, WooXFixture.Protocol.TradeTopic) > 0
                && server.SubscribersOf(WooXFixture.Spot, WooXFixture.Protocol.OrderBookTopic) > 0, "the subscriptions");
            server.PublishTrade(WooXFixture.Spot, 100.5, 0.25, true);
            WooXFixture.WaitFor(() => last != null, "the trade");
            Assert.Equal(100.5, last.Price);
            server.PublishBookUpdate(WooXFixture.Spot, 900, 1100, new double[0][], new double[0][]);
            WooXFixture.WaitFor(() => dom != null, "the book");
            Assert.Equal((101d, 100d), (dom.Asks.Single().Price, dom.Bids.Single().Price));
            spot.NewLast -= onLast;
            spot.NewLevel2 -= onLevel2;
        }
        finally
        {
            Core.Instance.Connections.RemoveConnection(connection);
            Core.Instance.Connections.RemoveConnection(refused);
        }
    }
}
