namespace TradingPlatform.BusinessLayer;

public partial class HistoryItemBar
{
    /// <summary>The date of a daily (or longer) bar: its left edge at the start of that day (UTC).</summary>
    public DateTime Day
    {
        get => this.TimeLeft.Date;
        set => this.TicksLeft = DateTime.SpecifyKind(value.Date, DateTimeKind.Utc).Ticks;
    }
}
