using HistoryGatewayServer;
using TradingPlatform.BusinessLayer;

namespace BinanceVendor.Tests;

/// <summary>
/// A spot connection whose external history source (064 on 016's history vendor, which the core lists from the output
/// folder) reads a history cache server listing BTCUSDT under the spot feed (its marker "{BinanceCom}").
/// </summary>
[Collection(SpotCollection.Name)]
public sealed class ExternalHistoryTests
{
    private readonly SpotFixture fixture;

    public ExternalHistoryTests(SpotFixture fixture)
    {
        this.fixture = fixture;
    }

    // Job: tick history of the last two hours: the ticks older than the native period (an hour) from the history
    // server, the ones after them from the exchange's aggregated trades (one a minute on the stub, at the minute's price).
    [Fact]
    public void Tick_history_joins_the_history_servers_old_ticks_with_the_exchanges_newer_ones()
    {
        // The history vendor caches the day files it downloads under the temp folder: a fresh one, so no earlier run's.
        var temp = Path.Combine(Path.GetTempPath(), "BinanceVendorTests-" + Guid.NewGuid().ToString("N"));
        Directory.CreateDirectory(temp);
        Environment.SetEnvironmentVariable("TMPDIR", temp);
        using var history = new DayFilesServer();
        history.AddFile("instruments", "Id,Name,LocalId,FeedName\nH1,BTC/USDT,BTCUSDT,{BinanceCom}\nH2,ETH/USDT,ETHUSDT,other feed\n");
        var now = DateTime.UtcNow;
        var old = new[] { now.AddMinutes(-50), now.AddMinutes(-40) };
        foreach (var day in old.GroupBy(t => t.Date))
            history.AddDay("trades/H1", DateTime.SpecifyKind(day.Key, DateTimeKind.Utc), "TimeTicks,Price,Size,AggressorFlag\n" +
                string.Concat(day.Select(t => $"{t.Ticks},{(t == old[0] ? "100.5" : "101.25")},1,Buy\n")));
        var endpoint = Core.Instance.Vendors.Vendors.Select(v => v.ConnectionParameters.GetItemByPath("AdditionalParametersGroup", "Gateway endpoint")).Single(i => i != null);
        endpoint.Value = history.BaseUrl;
        var info = Core.Instance.Connections.ConnectionsInfo.Single(i => i.VendorName == "{냇}" && i.Name == "{넁}");
        var connection = Core.Instance.Connections.CreateConnection(info, info.Settings);
        try
        {
            Assert.True(connection.Connect().Success);

            var ticks = connection.BusinessObjects.GetSymbol("BTCUSDT").GetHistory(new HistoryRequestParameters
            {
                Aggregation = new HistoryAggregationTick(HistoryType.Last),
                FromTime = now.AddHours(-2),
                ToTime = DateTime.UtcNow.AddMinutes(1)
            }).Cast<HistoryItemLast>().ToArray();

            Assert.Equal(new[] { 100.5, 101.25 }, ticks.Take(2).Select(t => t.Price));
            Assert.Equal(old[1], ticks[1].TimeLeft);
            Assert.InRange(ticks.Length, 40, 44);
            Assert.All(ticks.Skip(2), t => Assert.True(t.TimeLeft > old[1] && t.TimeLeft.Second == 0 && t.Volume == 0.001, t.TimeLeft + " " + t.Volume));
            Assert.Contains("GET /api/v3/aggTrades", fixture.Server.Requests);
        }
        finally
        {
            endpoint.Value = string.Empty;
            connection.Disconnect();
        }
    }
}
