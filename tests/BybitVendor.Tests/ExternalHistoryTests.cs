using HistoryGatewayServer;
using TradingPlatform.BusinessLayer;

namespace BybitVendor.Tests;

[Collection(BybitCollection.Name)]
public sealed class ExternalHistoryTests
{
    private const string Trades = "TimeTicks,Price,Size,AggressorFlag\n";
    private readonly BybitFixture fixture;

    public ExternalHistoryTests(BybitFixture fixture)
    {
        this.fixture = fixture;
    }

    /// <summary>Two trades 50 and 40 minutes ago in the history server's day files of BTCUSDT_SPOT (its id there: H1).</summary>
    private static DateTime AddOldTrades(DayFilesServer server, DateTime now)
    {
        var times = new[] { now.AddMinutes(-50), now.AddMinutes(-40) };
        foreach (var day in times.GroupBy(t => t.Date))
            server.AddDay("trades/H1", DateTime.SpecifyKind(day.Key, DateTimeKind.Utc), Trades + string.Concat(day.Select(t =>
                $"{t.Ticks},{(t == times[0] ? "100.5" : "101.25")},1,Buy\n")));
        return times[1];
    }

    private static HistoryItemLast[] LoadTicks(Symbol symbol, DateTime from) => symbol.GetHistory(new HistoryRequestParameters
    {
        Aggregation = new HistoryAggregationTick(HistoryType.Last),
        FromTime = from,
        ToTime = DateTime.UtcNow.AddMinutes(1)
    }).Cast<HistoryItemLast>().ToArray();

    // Job: tick history of the last two hours: the older ticks from the history server (064 through 016's vendor), the
    // ones after them (within the native period of an hour) from the exchange's recent trades.
    [Fact]
    public void TickHistory_OldTicksFromHistoryServer_ThenNativeTicks()
    {
        var now = DateTime.UtcNow;
        var lastOld = AddOldTrades(fixture.History, now);
        fixture.Server.PublishTrade("BTCUSDT", 123.5, 0.25, "Sell");

        var ticks = LoadTicks(fixture.Connection.BusinessObjects.GetSymbol("BTCUSDT_SPOT"), now.AddHours(-2));

        Assert.Equal(new[] { 100.5, 101.25 }, ticks.Take(2).Select(t => t.Price));
        Assert.Equal((lastOld, AggressorFlag.Buy), (ticks[1].TimeLeft, ticks[1].AggressorFlag));
        Assert.All(ticks.Skip(2), t => Assert.True(t.TimeLeft > lastOld));
        Assert.Contains(ticks.Skip(2), t => t.Price == 123.5 && t.Volume == 0.25 && t.AggressorFlag == AggressorFlag.Sell);
    }

    // Job: volume analysis by minute from the history server's files; a symbol the server does not list for the
    // exchange's feed (ETHUSDT_SPOT is under another feed) is refused.
    [Fact]
    public void VolumeAnalysis_FromHistoryServer_UnlistedSymbolRefused()
    {
        var day = new DateTime(2024, 1, 2, 0, 0, 0, DateTimeKind.Utc);
        fixture.History.AddDay("va/levels/1min/H1", day, "Price,Trades,Volume,BuyTrades,BuyVolume,SellTrades,SellVolume,MaxOneTradeVolume\n" +
            "#2024-01-02T10:00:00Z\nTOTAL,3,5,2,3,1,2,2\n100.5,2,4,1,2,1,2,2\n100.75,1,1,1,1,0,0,1\n");
        var request = new VolumeAnalysisByPeriodRequestParameters
        {
            SymbolId = "BTCUSDT_SPOT", Period = Period.MIN1, FromTime = day.AddHours(10), ToTime = day.AddHours(11), CalculatePriceLevels = true
        };

        var response = fixture.Connection.Vendor.LoadVolumeAnalysis(request);

        var data = Assert.Single(response.Items);
        Assert.Equal((5d, 2), (data.Total.Volume, data.PriceLevels.Count));
        Assert.Equal(4, data.PriceLevels[100.5].Volume);

        request.SymbolId = "ETHUSDT_SPOT";
        Assert.Null(fixture.Connection.Vendor.LoadVolumeAnalysis(request).Items);
    }

    // Error path: the history server refuses (no instrument list): the connection still connects, and the whole tick
    // request goes to the exchange (the server's day files are not used).
    [Fact]
    public void HistoryServerRefuses_TicksAllNative()
    {
        using var refusing = new DayFilesServer();
        var now = DateTime.UtcNow;
        AddOldTrades(refusing, now);
        using var server = new ExchangeServers.BybitServer(BybitFixture.ApiKey, BybitFixture.Secret);
        BybitFixture.AddInstruments(server);
        var endpoint = fixture.HistoryVendorSettings.GetItemByPath("AdditionalParametersGroup", "Gateway endpoint");
        endpoint.Value = refusing.BaseUrl;
        var connection = BybitFixture.CreateConnection(server, BybitFixture.ApiKey, BybitFixture.Secret);
        try
        {
            Assert.True(connection.Connect().Success);
            server.PublishTrade("BTCUSDT", 123.5, 0.25, "Sell");

            var ticks = LoadTicks(connection.BusinessObjects.GetSymbol("BTCUSDT_SPOT"), now.AddHours(-2));

            Assert.Equal(123.5, Assert.Single(ticks).Price);
            Assert.Equal(1, refusing.Requests["instruments"]);
            Assert.DoesNotContain(refusing.Requests.Keys, path => path.StartsWith("trades"));
        }
        finally
        {
            endpoint.Value = fixture.History.BaseUrl;
            connection.Disconnect();
        }
    }
}
