namespace TradingPlatform.BusinessLayer.Integration;

public partial class DayBarMessageFromHistoryCreator : DayBarMessageCreator
{
    /// <summary>The vendor's correction of a day bar built from history, applied before it is kept and pushed.</summary>
    public Action<DayBar> CorrectDayBar { get; set; }

    /// <summary>
    /// Builds the symbol's day bar of the given price type from today's bars: those given, or (when null) today's
    /// history loaded in the background.
    /// </summary>
    public void CreateDbFromHistory(string symbolId, HistoryType historyType, IList<IHistoryItem> todayHistory)
    {
        if (todayHistory == null)
        {
            this.CreateDbFromHistory(symbolId, historyType);
            return;
        }

        this.historyTypes[symbolId] = historyType;
        var bars = todayHistory.OfType<HistoryItemBar>().OrderBy(b => b.TicksLeft).ToList();
        if (bars.Count == 0)
            return;

        var dayBar = new DayBar(symbolId, new DateTime(bars[^1].TicksLeft, DateTimeKind.Utc))
        {
            Open = bars[0].Open,
            High = bars.Max(b => b.High),
            Low = bars.Min(b => b.Low),
            Last = bars[^1].Close,
            Volume = bars.Sum(b => b.Volume),
            Ticks = bars.Sum(b => b.Ticks)
        };
        this.CorrectDayBar?.Invoke(dayBar);
        this.dayBars[symbolId] = dayBar;
        this.PushMessage?.Invoke(Copy(dayBar));
    }
}
