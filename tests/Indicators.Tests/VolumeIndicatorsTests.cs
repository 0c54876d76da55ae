using System.Drawing;
using TradingPlatform.BusinessLayer;
using VolumeIndicators;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace Indicators.Tests;

public class VolumeIndicatorsTests
{
    // Yesterday 10:00 UTC: in the past and away from a day's border, whenever the tests run.
    private static readonly DateTime Start = DateTime.UtcNow.Date.AddDays(-1).AddHours(10);

    private static Indicator Create(string name)
    {
        _ = TestMarket.Connection;
        return Core.Instance.Indicators.CreateIndicator(Core.Instance.Indicators.All.Single(i => i.Name == name));
    }

    private static double[] Line(Indicator indicator, int line)
        => Enumerable.Range(0, indicator.Count).Select(i => indicator.GetValue(i, line, SeekOriginHistory.Begin)).ToArray();

    private static int PaintedPixels(Indicator indicator)
    {
        using var bitmap = new Bitmap(800, 400);
        using (var graphics = Graphics.FromImage(bitmap))
            indicator.OnPaintChart(new PaintChartEventArgs(graphics, new Rectangle(0, 0, 800, 400)));

        int painted = 0;
        for (int x = 0; x < bitmap.Width; x += 2)
            for (int y = 0; y < bitmap.Height; y += 2)
                if (bitmap.GetPixel(x, y).A != 0)
                    painted++;
        return painted;
    }

    [Fact]
    public void MinVolume_PlotsTheCloseBeforeEachLowVolumeBar()
    {
        var closes = Enumerable.Range(0, 9).Select(i => 100.0 + i).ToArray();
        var symbol = TestMarket.AddSymbol(0.01, TestMarket.MinuteBars(Start, closes, new double[] { 10, 5, 8, 3, 9, 7, 7, 2, 4 }));
        var history = symbol.GetHistory(Period.MIN1, Start);
        var indicator = Create("Min Volume");

        history.AddIndicator(indicator);

        Assert.Equal(new[] { double.NaN, double.NaN, 0, 102, 102, 102, 102, 106, double.NaN }, Line(indicator, 0));
    }

    [Fact]
    public void SegmentedVolume_WeighsPriceChangesByVolume_AndAveragesThemWithTheBuiltInMovingAverage()
    {
        var symbol = TestMarket.AddSymbol(0.01, TestMarket.MinuteBars(Start, new double[] { 10, 11, 13, 12, 15, 15, 18 }, new double[] { 1, 2, 3, 4, 5, 6, 7 }));
        var history = symbol.GetHistory(Period.MIN1, Start);
        var indicator = Create("Segmented Volume");
        var settings = indicator.Settings;
        settings.GetItemByName("Signal line period").Value = 3;
        indicator.Settings = settings;

        history.AddIndicator(indicator);

        Assert.Equal(new[] { double.NaN, double.NaN, 6, -4, 15, 0, 21 }, Line(indicator, 0));
        var signal = Line(indicator, 1);
        Assert.True(double.IsNaN(signal[3]));
        Assert.Equal(new[] { 17 / 3.0, 11 / 3.0, 12 }, signal[4..], new DoubleComparer());
    }

    [Fact]
    public void CommitmentOfTraders_SumsAggressiveVolumeSinceEachBarsHighAndLow_AndPaintsItsLabels()
    {
        var ticks = new List<HistoryItemLast>
        {
            TestMarket.Tick(Start.AddSeconds(1), 100.0, 1, AggressorFlag.Buy),
            TestMarket.Tick(Start.AddSeconds(2), 100.5, 2, AggressorFlag.Buy),
            TestMarket.Tick(Start.AddSeconds(3), 100.25, 3, AggressorFlag.Sell),
            TestMarket.Tick(Start.AddSeconds(4), 100.25, 4, AggressorFlag.Buy),
            TestMarket.Tick(Start.AddSeconds(5), 99.75, 5, AggressorFlag.Sell),
            TestMarket.Tick(Start.AddSeconds(6), 100.0, 6, AggressorFlag.Buy),
            TestMarket.Tick(Start.AddSeconds(61), 101.0, 1, AggressorFlag.Sell),
            TestMarket.Tick(Start.AddSeconds(62), 101.0, 9, AggressorFlag.NotSet),
            TestMarket.Tick(Start.AddSeconds(63), 100.75, 2, AggressorFlag.Sell),
            TestMarket.Tick(Start.AddSeconds(64), 100.5, 3, AggressorFlag.Buy),
        };
        var symbol = TestMarket.AddSymbol(0.25, TestMarket.MinuteBars(Start, new double[] { 100, 100.5 }, new double[] { 21, 15 }), ticks);
        var history = symbol.GetHistory(Period.MIN1, Start);
        var indicator = Create("COT High/Low");
        indicator.CurrentChart = new TestChart(history);

        history.AddIndicator(indicator);
        TestMarket.WaitFor(() => TestMarket.GetField<object>(indicator, "state").ToString() == "LoadedSuccessfully", "the tick history");

        var cache = TestMarket.GetField<object>(indicator, "commitmentOfTradersCache");
        (double high, double low) Bar(int index)
        {
            var args = new object[] { index, null };
            Assert.True((bool)cache.GetType().GetMethod("TryGetItem", System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic).Invoke(cache, args));
            return ((double)args[1].GetType().GetProperty("High").GetValue(args[1]), (double)args[1].GetType().GetProperty("Low").GetValue(args[1]));
        }
        Assert.Equal((2.0, 6.0), Bar(0));
        Assert.Equal((1.0, 0.0), Bar(1));
        Assert.True(PaintedPixels(indicator) > 0);
        history.RemoveIndicator(indicator);
    }

    [Fact]
    public void CommitmentOfTraders_LoadsAHistoryOfOneBar()
    {
        var symbol = TestMarket.AddSymbol(0.25, TestMarket.MinuteBars(Start, new double[] { 100 }, new double[] { 3 }),
            new List<HistoryItemLast> { TestMarket.Tick(Start.AddSeconds(1), 100.0, 3, AggressorFlag.Buy) });
        var history = symbol.GetHistory(Period.MIN1, Start);
        var indicator = Create("COT High/Low");
        indicator.CurrentChart = new TestChart(history);

        history.AddIndicator(indicator);
        TestMarket.WaitFor(() => TestMarket.GetField<object>(indicator, "state").ToString() == "LoadedSuccessfully", "the tick history");
        history.RemoveIndicator(indicator);
    }

    [Fact]
    public void TradesFlow_KeepsLiveTradesNewestFirst_MergesThoseOfOneTimeSlotPriceAndSide_AndPaintsThem()
    {
        var symbol = TestMarket.AddSymbol(0.25, TestMarket.MinuteBars(Start, new double[] { 100 }, new double[] { 1 }));
        var history = symbol.GetHistory(Period.MIN1, Start);
        var indicator = Create("Trades Flow");
        indicator.CurrentChart = new TestChart(history);
        var settings = indicator.Settings;
        settings.GetItemByName("Aggregation").Value = true;
        settings.GetItemByName("AggregationTime").Value = 1000;
        indicator.Settings = settings;
        history.AddIndicator(indicator);

        var time = Start.AddSeconds(10);
        TestMarket.Vendor.PushLast(symbol.Id, 100, 5, time, AggressorFlag.Buy);
        TestMarket.Vendor.PushLast(symbol.Id, 100, 3, time.AddMilliseconds(1), AggressorFlag.Buy);
        TestMarket.Vendor.PushLast(symbol.Id, 100.25, 2, time.AddMilliseconds(2), AggressorFlag.Sell);

        var trades = TestMarket.GetField<List<TradeData>>(indicator, "trades");
        Assert.Equal(new[] { (AggressorFlag.Sell, 2.0, 100.25), (AggressorFlag.Buy, 8.0, 100.0) }, trades.Select(t => (t.flag, t.size, t.price)));
        Assert.True(PaintedPixels(indicator) > 0);
        history.RemoveIndicator(indicator);
    }

    [Fact]
    public void TradesFlow_KeepsOnlyTheTradesTheWindowCanShow()
    {
        var symbol = TestMarket.AddSymbol(0.25, TestMarket.MinuteBars(Start, new double[] { 100 }, new double[] { 1 }));
        var history = symbol.GetHistory(Period.MIN1, Start);
        var indicator = Create("Trades Flow");
        indicator.CurrentChart = new TestChart(history);
        history.AddIndicator(indicator);

        for (int i = 0; i < 300; i++)
            TestMarket.Vendor.PushLast(symbol.Id, 100 + i % 4 * 0.25, 1, Start.AddSeconds(20 + i), i % 2 == 0 ? AggressorFlag.Buy : AggressorFlag.Sell);

        Assert.InRange(TestMarket.GetField<List<TradeData>>(indicator, "trades").Count, 1, 100);
        history.RemoveIndicator(indicator);
    }

    [Fact]
    public void DynamicVpoc_BuildsTheSessionProfileFromTickHistory_AndMovesWithLiveTrades()
    {
        var ticks = new List<HistoryItemLast>
        {
            TestMarket.Tick(Start.AddSeconds(1), 100.0, 5),
            TestMarket.Tick(Start.AddSeconds(2), 100.25, 10),
            TestMarket.Tick(Start.AddSeconds(3), 100.5, 3),
            TestMarket.Tick(Start.AddSeconds(61), 100.25, 4),
            TestMarket.Tick(Start.AddSeconds(62), 100.75, 20),
            TestMarket.Tick(Start.AddSeconds(121), 100.5, 1),
        };
        var symbol = TestMarket.AddSymbol(0.25, TestMarket.MinuteBars(Start, new double[] { 100.5, 100.75, 100.5 }, new double[] { 18, 24, 1 }), ticks);
        var history = symbol.GetHistory(Period.MIN1, Start);
        var indicator = (DynamicVPOC)Create("Dynamic VPOC");
        indicator.CurrentChart = new TestChart(history);

        history.AddIndicator(indicator);
        TestMarket.WaitFor(() => indicator.IsLoadedSuccessfully && !indicator.IsLoading, "the tick history");

        // lines: 0 top of the value area, 1 POC, 2 bottom of the value area (70% of the volume)
        Assert.Equal((100.25, 100.25, 100.0), (indicator.GetValue(0, 0, SeekOriginHistory.Begin), indicator.GetValue(0, 1, SeekOriginHistory.Begin), indicator.GetValue(0, 2, SeekOriginHistory.Begin)));
        Assert.Equal((100.75, 100.75, 100.25), (indicator.GetValue(1, 0, SeekOriginHistory.Begin), indicator.GetValue(1, 1, SeekOriginHistory.Begin), indicator.GetValue(1, 2, SeekOriginHistory.Begin)));

        TestMarket.Vendor.PushLast(symbol.Id, 100.5, 30, Start.AddSeconds(150), AggressorFlag.Buy);

        Assert.Equal((100.75, 100.5, 100.5), (indicator.GetValue(0, 0), indicator.GetValue(0, 1), indicator.GetValue(0, 2)));
        history.RemoveIndicator(indicator);
    }

    private sealed class DoubleComparer : IEqualityComparer<double>
    {
        public bool Equals(double x, double y) => Math.Abs(x - y) < 1e-9;
        public int GetHashCode(double obj) => 0;
    }
}
