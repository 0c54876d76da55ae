using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;

namespace Indicators.Tests;

/// <summary>One connection of the test vendor for the whole run (the core is a singleton); each test uses its own symbol.</summary>
public static class TestMarket
{
    private static readonly Lazy<Connection> connection = new(() =>
    {
        Core.Instance.Initialize();
        var info = new ConnectionInfo { Name = "Indicators tests", VendorName = IndicatorsTestVendor.VENDOR_NAME, Settings = new List<SettingItem>(), SyncMsgProcessing = true };
        var result = Core.Instance.Connections.CreateConnection(info);
        result.Connect();
        Assert.True(result.Connected);
        return result;
    });

    public static Connection Connection => connection.Value;

    public static IndicatorsTestVendor Vendor => (IndicatorsTestVendor)Connection.Vendor;

    /// <summary>A new symbol serving these bars and trades.</summary>
    public static Symbol AddSymbol(double tickSize, IEnumerable<HistoryItemBar> bars, IEnumerable<HistoryItemLast> ticks = null)
    {
        string id = "S" + Guid.NewGuid().ToString("N");
        Vendor.AddSymbol(id, tickSize, bars, ticks ?? Enumerable.Empty<HistoryItemLast>());
        return Connection.BusinessObjects.GetSymbol(id);
    }

    /// <summary>One-minute bars from start with the given closes and volumes (open = high = low = close).</summary>
    public static List<HistoryItemBar> MinuteBars(DateTime start, double[] closes, double[] volumes)
        => closes.Select((c, i) => new HistoryItemBar
        {
            TicksLeft = start.AddMinutes(i).Ticks,
            TicksRight = start.AddMinutes(i + 1).Ticks - 1,
            Open = c,
            High = c,
            Low = c,
            Close = c,
            Volume = volumes[i]
        }).ToList();

    public static HistoryItemLast Tick(DateTime time, double price, double volume, AggressorFlag flag = AggressorFlag.Buy)
        => new() { TicksLeft = time.Ticks, Price = price, Volume = volume, AggressorFlag = flag };

    public static void WaitFor(Func<bool> condition, string what)
    {
        var deadline = DateTime.UtcNow.AddSeconds(20);
        while (!condition())
        {
            if (DateTime.UtcNow > deadline)
                throw new TimeoutException("Timed out waiting for " + what);
            Thread.Sleep(20);
        }
    }

    public static T GetField<T>(object target, string name)
        => (T)target.GetType().GetField(name, System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic).GetValue(target);
}

/// <summary>A chart of one 800 x 400 window: bar i of its history is drawn at x = 10 i, a price p at y = 400 - 10 (p - 90).</summary>
public class TestChart : IChart, IChartWindow, IChartWindowCoordinatesConverter
{
    private readonly HistoricalData history;

    public TestChart(HistoricalData history)
    {
        this.history = history;
    }

    public IChartWindow MainWindow => this;
    public IChartWindow[] Windows => new IChartWindow[] { this };
    public int BarsWidth => 10;
    public ISessionsContainer CurrentSessionContainer => null;
    public TradingPlatform.BusinessLayer.TimeZone CurrentTimeZone => TradingPlatform.BusinessLayer.TimeZone.Utc;
    public Rectangle ClientRectangle => new(0, 0, 800, 400);
    public IChartWindowCoordinatesConverter CoordinatesConverter => this;

    public DateTime GetTime(double x)
    {
        int index = Math.Clamp((int)(x / 10), 0, this.history.Count - 1);
        return this.history[index, SeekOriginHistory.Begin].TimeLeft;
    }

    public double GetBarIndex(DateTime time)
    {
        for (int i = this.history.Count - 1; i >= 0; i--)
        {
            if (this.history[i, SeekOriginHistory.Begin].TimeLeft <= time)
                return i;
        }
        return 0;
    }

    public double GetChartX(DateTime time) => this.GetBarIndex(time) * 10;
    public double GetChartY(double price) => 400 - 10 * (price - 90);
}
