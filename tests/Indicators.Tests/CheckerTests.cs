using TradingPlatform.BusinessLayer;

namespace Indicators.Tests;

/// <summary>An indicator that counts how often the core initializes, updates and clears it.</summary>
public class CountingTestIndicator : Indicator
{
    public static int Inits, Updates, Clears;

    public CountingTestIndicator()
    {
        this.Name = "Counting test indicator";
        this.AddLineSeries("line", System.Drawing.Color.Red, 1, LineStyle.Solid);
    }

    protected override void OnInit() => Interlocked.Increment(ref Inits);
    protected override void OnUpdate(UpdateArgs args) => Interlocked.Increment(ref Updates);
    protected override void OnClear() => Interlocked.Increment(ref Clears);
}

/// <summary>An indicator that fails when it is initialized.</summary>
public class ThrowingTestIndicator : Indicator
{
    public const string MESSAGE = "Throwing test indicator fails on purpose";

    public ThrowingTestIndicator()
    {
        this.Name = "Throwing test indicator";
    }

    protected override void OnInit() => throw new InvalidOperationException(MESSAGE);
}

public class CheckerTests
{
    [Fact]
    public void CheckMe_CreatesCalculatesAndRemovesEveryRegisteredIndicator_AndLogsTheOneThatThrows()
    {
        var start = DateTime.UtcNow.AddHours(-2);
        start = new DateTime(start.Ticks - start.Ticks % TimeSpan.TicksPerMinute, DateTimeKind.Utc);
        var closes = Enumerable.Range(0, 60).Select(i => 100 + Math.Sin(i / 5.0)).ToArray();
        var ticks = Enumerable.Range(0, 60).Select(i => TestMarket.Tick(start.AddMinutes(i).AddSeconds(5), closes[i], 1 + i % 3, i % 2 == 0 ? AggressorFlag.Buy : AggressorFlag.Sell));
        var symbol = TestMarket.AddSymbol(0.01, TestMarket.MinuteBars(start, closes, closes.Select((_, i) => 10.0 + i % 7).ToArray()), ticks);
        var history = symbol.GetHistory(Period.MIN1, start.AddMinutes(-30));

        var info = Core.Instance.Indicators.All.Single(i => i.Name == "Check me");
        Assert.Equal("Hidden", info.Key.FoldersHierarchy.First());
        var errors = new List<ApplicationLoggerEvent>();
        void OnLog(ApplicationLoggerEvent e)
        {
            if (e.Exception != null)
                lock (errors) errors.Add(e);
        }
        int inits = CountingTestIndicator.Inits, updates = CountingTestIndicator.Updates, clears = CountingTestIndicator.Clears;

        Core.Instance.Loggers.NewLog += OnLog;
        try
        {
            history.AddIndicator(Core.Instance.Indicators.CreateIndicator(info));
        }
        finally
        {
            Core.Instance.Loggers.NewLog -= OnLog;
        }

        // one instance over each of the two histories, each calculated over the 60 bars, then removed
        Assert.Equal(2, CountingTestIndicator.Inits - inits);
        Assert.Equal(120, CountingTestIndicator.Updates - updates);
        Assert.Equal(2, CountingTestIndicator.Clears - clears);
        // the log is the program's: the emulator connection of the other check may still log its cancelled work here
        Assert.Single(errors, e => e.Exception.Message == ThrowingTestIndicator.MESSAGE);
    }

    [Fact]
    public void CheckMe_OnTheEmulatorsES_RunsItsIndicatorsOverTheHistoryUpToNow()
    {
        Core.Instance.Initialize();
        var info = EmulatorVendor.EmulatorVendor.GetVendorMetaData().GetDefaultConnections()[0];
        info.Name = "Emulator " + Guid.NewGuid().ToString("N");
        var connection = Core.Instance.Connections.CreateConnection(info);
        try
        {
            var result = connection.Connect();
            Assert.True(result.Success, result.Message);
            var es = connection.BusinessObjects.GetSymbol("ES");
            // no end given: the bars up to now
            var history = es.GetHistory(Period.MIN1, Core.Instance.TimeUtils.DateTimeUtcNow.AddDays(-3));
            Assert.True(history.Count > 1000, $"{history.Count} bars");

            int updates = CountingTestIndicator.Updates;
            var checkMe = Core.Instance.Indicators.CreateIndicator(Core.Instance.Indicators.All.Single(i => i.Name == "Check me"));
            history.AddIndicator(checkMe);

            // Check me asks for 3 days and 1 day with no end: its counting indicators run over both histories' bars
            Assert.True(CountingTestIndicator.Updates - updates >= history.Count, $"{CountingTestIndicator.Updates - updates} updates");
            history.RemoveIndicator(checkMe);
        }
        finally
        {
            Core.Instance.Connections.RemoveConnection(connection);
        }
    }
}
