namespace TradingPlatform.BusinessLayer.Misc;

/// <summary>
/// The borders of the bars of a period: from StartDateTime (a session start) where it is set, else from the calendar
/// (months and years by the calendar, shorter periods as whole multiples of their length since the epoch).
/// </summary>
public class HistoryItemBarCreator
{
    private readonly Period period;

    public SessionTransitionMonitor SessionTransitionMonitor { get; }

    /// <summary>The period of the items the bars are built from.</summary>
    public Period HistoryPeriod { get; set; }

    public DateTime StartDateTime { get; set; }

    private HistoryItemBarCreator(Period period, SessionTransitionMonitor sessionTransitionMonitor)
    {
        this.period = period;
        this.SessionTransitionMonitor = sessionTransitionMonitor;
    }

    public static HistoryItemBarCreator CreateHistoryAggregator(Period period, SessionTransitionMonitor sessionTransitionMonitor)
        => new(period, sessionTransitionMonitor);

    /// <summary>The left border of the bar that holds the time and its right border (the tick before the next bar), in DateTime ticks.</summary>
    public void FindBarBorders(DateTime time, out long barLeftBorder, out long barRightBorder)
    {
        var ticks = time.Ticks;
        var multiplier = Math.Max(1, this.period.PeriodMultiplier);
        if (this.period.BasePeriod is BasePeriod.Month or BasePeriod.Year && this.StartDateTime == default)
        {
            var months = this.period.BasePeriod == BasePeriod.Year ? 12 * multiplier : multiplier;
            var index = ((time.Year - 1) * 12 + time.Month - 1) / months * months;
            var left = new DateTime(index / 12 + 1, index % 12 + 1, 1, 0, 0, 0, DateTimeKind.Utc);
            barLeftBorder = left.Ticks;
            barRightBorder = left.AddMonths(months).Ticks - 1;
            return;
        }

        var length = this.period.Ticks > 0 ? this.period.Ticks : TimeSpan.TicksPerDay;
        var start = this.StartDateTime.Ticks;
        var steps = (ticks - start) / length - (ticks < start && (ticks - start) % length != 0 ? 1 : 0);
        barLeftBorder = start + steps * length;
        barRightBorder = barLeftBorder + length - 1;
    }
}
