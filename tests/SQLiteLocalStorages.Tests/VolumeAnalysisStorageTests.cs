using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Modules.Utilities.SQLite;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.BusinessLayer.VolumeAnalysis.Storage;
using VolumeAnalysisStorage = SQLiteVolumeAnalysisLocalStorage.SQLiteVolumeAnalysisLocalStorage;

namespace SQLiteLocalStorages.Tests;

public class VolumeAnalysisStorageTests
{
    private static readonly DateTime T0 = new(2026, 3, 2, 10, 0, 0, DateTimeKind.Utc);

    private static VolumeAnalysisItem Item(int trades, double volume) => new()
    {
        Trades = trades, BuyTrades = trades - 1, SellTrades = 1,
        Volume = volume, BuyVolume = volume - 0.5, SellVolume = 0.5,
        MaxOneTradeVolume = volume / 2, MinDelta = -1.25, MaxDelta = volume - 1,
    };

    private static VolumeAnalysisData Bar(int minute, int trades, double volume) => new()
    {
        TimeLeft = T0.AddMinutes(minute),
        Total = Item(trades, volume),
        PriceLevels = new Dictionary<double, VolumeAnalysisItem> { [101.5] = Item(trades - 1, volume - 1), [101.75] = Item(1, 1) },
    };

    private static void AssertEqual(VolumeAnalysisItem expected, VolumeAnalysisItem actual)
    {
        Assert.Equal(
            (expected.Trades, expected.BuyTrades, expected.SellTrades, expected.Volume, expected.BuyVolume, expected.SellVolume, expected.MaxOneTradeVolume, expected.MinDelta, expected.MaxDelta),
            (actual.Trades, actual.BuyTrades, actual.SellTrades, actual.Volume, actual.BuyVolume, actual.SellVolume, actual.MaxOneTradeVolume, actual.MinDelta, actual.MaxDelta));
    }

    [Fact]
    public void SavedVolumeAnalysisLoadsBackEqualAndAMissingEntryReadsAsAbsent()
    {
        using var folder = new TempFolder();
        var storage = new VolumeAnalysisStorage();
        storage.Connect(folder.File("va.db"));

        var description = new VolumeAnalysisDescription { SymbolId = "ES.CME", Period = Period.MIN1, IncludePriceLevels = true };
        var range = new Interval<DateTime>(T0, T0.AddMinutes(2));
        var bars = new List<VolumeAnalysisData> { Bar(0, 5, 12), Bar(1, 3, 7.5), Bar(2, 9, 20) };

        storage.Save(new VolumeAnalysisInterval { Description = description, Interval = range, VolumeAnalysis = bars });

        // A storage opened anew on the same file reads what was saved.
        var reopened = new VolumeAnalysisStorage();
        reopened.Connect(folder.File("va.db"));
        var loaded = reopened.Load(description, range);

        Assert.Equal(bars.Select(b => b.TimeLeft), loaded.VolumeAnalysis.Select(b => b.TimeLeft));
        for (var i = 0; i < bars.Count; i++)
        {
            AssertEqual(bars[i].Total, loaded.VolumeAnalysis[i].Total);
            Assert.Equal(bars[i].PriceLevels.Keys.OrderBy(k => k), loaded.VolumeAnalysis[i].PriceLevels.Keys.OrderBy(k => k));
            foreach (var level in bars[i].PriceLevels)
                AssertEqual(level.Value, loaded.VolumeAnalysis[i].PriceLevels[level.Key]);
        }
        Assert.Equal(new[] { range }, reopened.GetInfo(description).StoredIntervals);

        // Another symbol (or the same symbol at another period) was never saved: nothing is stored for it.
        var missing = new VolumeAnalysisDescription { SymbolId = "NQ.CME", Period = Period.MIN1, IncludePriceLevels = true };
        Assert.Null(reopened.GetInfo(missing).StoredIntervals);
        Assert.Throws<SQLiteStorageException>(() => reopened.Load(missing, range));
        Assert.Null(reopened.GetInfo(new VolumeAnalysisDescription { SymbolId = "ES.CME", Period = Period.MIN5 }).StoredIntervals);
    }

    [Fact]
    public void AMissingMinimumDeltaLoadsAsZeroAndKeepsTheMaximumDelta()
    {
        using var folder = new TempFolder();
        var storage = new VolumeAnalysisStorage();
        storage.Connect(folder.File("va.db"));
        var description = new VolumeAnalysisDescription { SymbolId = "ES.CME", Period = Period.MIN1 };
        var bar = Bar(0, 5, 12);
        bar.Total.MinDelta = double.NaN;

        storage.Save(new VolumeAnalysisInterval { Description = description, Interval = new Interval<DateTime>(T0, T0), VolumeAnalysis = [bar] });

        var loaded = storage.Load(description, new Interval<DateTime>(T0, T0)).VolumeAnalysis.Single().Total;
        Assert.Equal((0d, 11d), (loaded.MinDelta, loaded.MaxDelta));
    }

    [Fact]
    public void SavingARangeAgainReplacesItsBarsAndJoinsTheStoredRanges()
    {
        using var folder = new TempFolder();
        var storage = new VolumeAnalysisStorage();
        storage.Connect(folder.File("va.db"));
        var description = new VolumeAnalysisDescription { SymbolId = "ES.CME", Period = Period.MIN1 };

        storage.Save(new VolumeAnalysisInterval
        {
            Description = description,
            Interval = new Interval<DateTime>(T0, T0.AddMinutes(2)),
            VolumeAnalysis = [Bar(0, 5, 12), Bar(1, 3, 7.5), Bar(2, 9, 20)],
        });
        storage.Save(new VolumeAnalysisInterval
        {
            Description = description,
            Interval = new Interval<DateTime>(T0.AddMinutes(1), T0.AddMinutes(4)),
            VolumeAnalysis = [Bar(1, 4, 8), Bar(3, 2, 2)],
        });

        var loaded = storage.Load(description, new Interval<DateTime>(T0, T0.AddMinutes(4))).VolumeAnalysis;

        // Minute 2 lay in the range saved again and was not in the new data: it is gone; minute 1 holds the new bar.
        Assert.Equal(new[] { T0, T0.AddMinutes(1), T0.AddMinutes(3) }, loaded.Select(b => b.TimeLeft));
        Assert.Equal(new[] { 5, 4, 2 }, loaded.Select(b => b.Total.Trades));
        Assert.All(loaded, b => Assert.Null(b.PriceLevels));
        Assert.Equal(new[] { new Interval<DateTime>(T0, T0.AddMinutes(4)) }, storage.GetInfo(description).StoredIntervals);
    }
}
