using System.Security.Authentication;
using PolygonVendor.RestApi.Internal;
using WebSocket4Net;
using Server = PolygonServer.PolygonServer;

namespace PolygonVendor.Tests;

/// <summary>
/// One replacement service for all tests (tickers, minute bars, stock trades, articles) with the part's REST client
/// pointed at it (PolygonRestClient.BASE_URL).
/// </summary>
public sealed class PolygonFixture : IDisposable
{
    public const string ApiKey = "polygon-key";
    public static readonly DateTime HistoryStart = new(2024, 3, 4, 14, 30, 0, DateTimeKind.Utc);

    public Server Server { get; } = new(ApiKey, PolygonStrings.SubscribeAction(), PolygonStrings.UnsubscribeAction());

    public PolygonFixture()
    {
        Server.AddTicker(new("AAPL", "Apple Inc.", "stocks", "CS", "XNAS"));
        Server.AddTicker(new("AAL", "American Airlines Group Inc.", "stocks", "CS", "XNAS"));
        Server.AddTicker(new("AA", "Alcoa Corporation", "stocks", "CS", "XNYS"));
        Server.AddTicker(new("MSFT", "Microsoft Corporation", "stocks", "CS", "XNAS"));
        for (var i = 0; i < 10; i++)
            Server.AddBar(new("AAPL", HistoryStart.AddMinutes(i), 170 + i, 171 + i, 169 + i, 170.5 + i, 100, 10));
        PolygonRestClient.BASE_URL = Server.HttpUrl;
    }

    /// <summary>A stream socket made as the vendor makes its three sockets (only the address is the server's).</summary>
    public WebSocket OpenStream()
    {
        var socket = new WebSocket(Server.WsUrl("/stocks"), string.Empty, null, null, string.Empty, string.Empty, WebSocketVersion.None, null, SslProtocols.Tls12, 0);
        using var opened = new ManualResetEventSlim();
        socket.Opened += (_, _) => opened.Set();
        socket.Open();
        Assert.True(opened.Wait(TimeSpan.FromSeconds(60)), "the stream did not open");
        return socket;
    }

    public static void WaitFor(Func<bool> condition, string what)
        => Assert.True(SpinWait.SpinUntil(condition, TimeSpan.FromSeconds(60)), "Timed out waiting for " + what);

    public void Dispose() => Server.Dispose();
}

[CollectionDefinition(Name)]
public sealed class PolygonCollection : ICollectionFixture<PolygonFixture>
{
    public const string Name = "Polygon";
}
