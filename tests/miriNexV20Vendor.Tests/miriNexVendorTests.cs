using System.Reflection;
using miriNex.ProtoFiles;
using miriNexServer;
using miriNexV20Vendor;
using TradingPlatform.BusinessLayer;

namespace miriNexV20Vendor.Tests;

public sealed class miriNexFixture : IDisposable
{
    public const string ClientId = "app-id", Secret = "app-secret", Token = "token-1";
    public miriNexTestServer Server { get; } = new(ClientId, Secret, Token);

    public miriNexFixture()
    {
        Core.Instance.Initialize();
        Server.Trust();
    }

    internal miriNexClient Connect()
    {
        var client = new miriNexClient(ClientId, false, new miriNexServerConnectionSettings("127.0.0.1", Server.Port));
        client.Connect(CancellationToken.None);
        return client;
    }

    public void Dispose() => Server.Dispose();
}

public class miriNexVendorTests : IClassFixture<miriNexFixture>
{
    private readonly miriNexFixture fixture;
    public miriNexVendorTests(miriNexFixture fixture) => this.fixture = fixture;

    [Fact]
    public void ConnectIsRefusedByTheMultiAssetLicence()
    {
        var info = Core.Instance.Connections.ConnectionsInfo.First(i => i.VendorName == "miriNexV20Vendor");
        var result = Core.Instance.Connections.CreateConnection(info, null).Connect();
        Assert.False(result.Success);
    }

    [Fact]
    public void AuthorizesAppAndAccountAndLoadsSymbols()
    {
        var client = fixture.Connect();
        try
        {
            Assert.True(client.AuthorizeApp(miriNexFixture.ClientId, miriNexFixture.Secret, CancellationToken.None, out _));
            var account = client.GetAlowedAccountIDs(miriNexFixture.Token, CancellationToken.None, out _).Single();
            Assert.True(client.AuthorizeAccount(account, miriNexFixture.Token, CancellationToken.None, out _));

            var light = client.GetLightSymbolsList((long)account.ctidTraderAccountId, CancellationToken.None, out _);
            var full = client.GetFullSymbols((long)account.ctidTraderAccountId, light, CancellationToken.None, out _);
            Assert.Equal(new[] { "EURUSD", "GBPUSD" }, light.Select(s => s.symbolName));
            Assert.Equal(0.00001, new miriNexSymbol(light[0], full[0]).TickSize, 10);
        }
        finally { client.Disconnect(); }
    }

    [Fact]
    public void WrongSecretIsRefusedWithTheServersError()
    {
        var client = fixture.Connect();
        try
        {
            Assert.False(client.AuthorizeApp(miriNexFixture.ClientId, "wrong", CancellationToken.None, out var error));
            Assert.Equal("Client authentication failed", error.Description);
        }
        finally { client.Disconnect(); }
    }

    [Fact]
    public void SpotEventsWithoutMessageIdReachTheQuoteHandler()
    {
        // Events carry no clientMsgId; matching them against the waiters must not throw and drop them.
        var client = fixture.Connect();
        try
        {
            var spot = new TaskCompletionSource<ProtoOASpotEvent>();
            client.OnSpot += e => spot.TrySetResult(e);
            client.SubscribeSpots(miriNexTestServer.AccountId, 1, CancellationToken.None, out var error);
            Assert.Null(error);
            Assert.True(spot.Task.Wait(5000));
            var symbol = new miriNexSymbol(new ProtoOALightSymbol(), new ProtoOASymbol { Digits = 5 });
            Assert.Equal((1.07999, 1.08001), (symbol.FormatSpotPrice(spot.Task.Result.Bid), symbol.FormatSpotPrice(spot.Task.Result.Ask)));
        }
        finally { client.Disconnect(); }
    }

    [Fact]
    public void PositionWithAPlainStopLossHasItsStopLoss()
    {
        // A normal (not guaranteed) stop loss on a position becomes the position's SL order.
        Assert.True(new ProtoOAPosition { stopLoss = 1.07500 }.HasStopLoss());
    }

    [Fact]
    public void BarHistoryBecomesBarsRebuiltFromLowAndDeltas()
    {
        var client = fixture.Connect();
        try
        {
            var from = new DateTimeOffset(2026, 1, 5, 10, 0, 0, TimeSpan.Zero);
            var bars = client.GetBarHistory(miriNexTestServer.AccountId, 1, ProtoOATrendbarPeriod.M1,
                from.ToUnixTimeMilliseconds(), from.AddMinutes(10).ToUnixTimeMilliseconds(), CancellationToken.None, out _);
            Assert.Equal(10, bars.Count);

            var symbol = new miriNexSymbol(new ProtoOALightSymbol(), new ProtoOASymbol { Digits = 5 });
            var create = typeof(global::miriNexV20Vendor.miriNexV20Vendor).GetMethod("CreateBarMessage", BindingFlags.NonPublic | BindingFlags.Static);
            var bar = (HistoryItemBar)create.Invoke(null, new object[] { bars[0], symbol });
            double low = bars[0].Low / 1e5;
            Assert.Equal(from.UtcDateTime, bar.TimeLeft);
            Assert.Equal(low, bar.Low, 9);
            Assert.Equal(low + 1e-5, bar.Open, 9);
            Assert.Equal(low + 3e-5, bar.High, 9);
            Assert.Equal(low + 2e-5, bar.Close, 9);
        }
        finally { client.Disconnect(); }
    }
}
