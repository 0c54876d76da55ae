using TradingPlatform.BusinessLayer;

namespace HistoryProcessors.Tests;

// The Renko processor ends the program at its guard here; its brick builder (냭.RenkoBuilder and its subclasses) is tested on its own.
public class RenkoBuilderTests
{
    [Fact]
    public void ClosesOfMinuteBarsBecomeBricks()
    {
        var parameters = new HistoryRequestParameters
        {
            Symbol = TestSymbols.WithTickSize(1),
            Aggregation = new HistoryAggregationRenko(Period.MIN1, HistoryType.Last, 2, RenkoStyle.InvertCloseBased, 100, 100, false, false)
        };
        var builder = 냭.RenkoBuilder.Create(parameters);
        builder.IsSessionStartedFunc = (_, _) => false;

        var t0 = new DateTime(2024, 1, 2, 10, 0, 0, DateTimeKind.Utc).Ticks;
        var closes = new double[] { 100, 101, 103, 104, 106, 105, 101, 100 };
        var bars = closes.Select((c, i) => (IHistoryItem)new HistoryItemBar
        {
            TicksLeft = t0 + i * TimeSpan.TicksPerMinute, TicksRight = t0 + (i + 1) * TimeSpan.TicksPerMinute - 1,
            Open = c, High = c, Low = c, Close = c, Volume = 1
        }).ToList();

        var bricks = builder.ProcessHistory(bars, 100).Cast<HistoryItemBar>().Select(b => (b.Open, b.Close)).ToList();
        // Bricks of 2: up at 103, 104 and 106; a reversal needs a close 2 below the last body (101), then 100 closes one more.
        Assert.Equal(new[] { (100.0, 102.0), (102.0, 104.0), (104.0, 106.0), (104.0, 102.0), (102.0, 100.0) }, bricks);
    }

    [Fact]
    public void LiveBrickOfARisingHighLowBarClosesAtItsHigh()
    {
        var parameters = new HistoryRequestParameters
        {
            Symbol = TestSymbols.WithTickSize(1),
            Aggregation = new HistoryAggregationRenko(Period.MIN1, HistoryType.Last, 2, RenkoStyle.LowToHigh, 100, 100, false, false)
        };
        var builder = 냭.RenkoBuilder.Create(parameters);
        builder.IsSessionStartedFunc = (_, _) => false;

        var t0 = new DateTime(2024, 1, 2, 10, 0, 0, DateTimeKind.Utc).Ticks;
        HistoryItemBar Bar(int minute, double high, double low) => new()
        {
            TicksLeft = t0 + minute * TimeSpan.TicksPerMinute, TicksRight = t0 + (minute + 1) * TimeSpan.TicksPerMinute - 1,
            Open = low, High = high, Low = low, Close = high, Volume = 1
        };
        builder.ProcessHistory(new List<IHistoryItem> { Bar(0, 100, 100), Bar(1, 100, 100) }, 100);

        // The bar's midpoint rose, so its low is tested before its high and the high is the latest price.
        var brick = (HistoryItemBar)builder.HandleUpdatedHistoryItem(Bar(2, 101, 100));
        Assert.Equal((100.0, 101.0), (brick.Open, brick.Close));
    }
}
