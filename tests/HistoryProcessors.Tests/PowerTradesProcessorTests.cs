using PowerTradesProcessing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.PowerTrades;

namespace HistoryProcessors.Tests;

// The power-trades processor ends the program at its guard here; its calculation class PowerTradesProcessor is tested on its own.
public class PowerTradesProcessorTests
{
    [Fact]
    public void TradesWithinTenSecondsAndFourTicksMakeOneZone()
    {
        var settings = new PowerTradesParameters { TimeInterval = 10, BasisVolumeInterval = 60, TotalVolume = 10, MaxZoneHeight = 4, DeltaFilter = 50 };
        var processor = new PowerTradesProcessor(settings) { Symbol = TestSymbols.WithTickSize(1) };
        processor.Initialize();

        var t0 = new DateTime(2024, 1, 2, 10, 0, 0, DateTimeKind.Utc);
        var trades = new (int s, double price, double volume, AggressorFlag side)[]
        {
            (0, 100, 5, AggressorFlag.Buy), (2, 101, 4, AggressorFlag.Buy), (4, 100, 3, AggressorFlag.Sell),
            (6, 102, 2, AggressorFlag.Buy), (8, 105, 6, AggressorFlag.Buy), (12, 110, 1, AggressorFlag.Buy)
        };
        var zones = trades.SelectMany(t => processor.Process(new TradeItem
            { Time = t0.AddSeconds(t.s), Price = t.price, Volume = t.volume, AggressorFlag = t.side }) ?? new List<IPowerTradesHistoryItem>()).ToList();

        // 105 lies outside the 2-tick band around the first price; the trade at 12 s closes the zone.
        var zone = Assert.Single(zones);
        Assert.Equal((100.0, 102.0, 14.0, 8.0, 57.14), (zone.MinPrice, zone.MaxPrice, zone.CumulativeVolume, zone.Delta, zone.DeltaPercent));
        Assert.Equal((t0, t0.AddSeconds(6)), (zone.LeftTime, zone.RightTime));
    }
}
