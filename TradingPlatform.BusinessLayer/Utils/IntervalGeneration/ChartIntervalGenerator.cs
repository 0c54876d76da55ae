using TradingPlatform.BusinessLayer.Misc;

namespace TradingPlatform.BusinessLayer.Utils.IntervalGeneration;

/// <summary>
/// Walks the bars of a period as a chart draws them (UTC ranges, the end being the next bar's start): Current is the bar that
/// holds the time the generator was moved to, bars starting at session starts where the sessions container has sessions.
/// </summary>
public partial class ChartIntervalGenerator : IntervalGenerator
{
    private readonly HistoryItemBarCreator barCreator;
    private readonly SessionTransitionMonitor sessions;

    public NewBarOnSessionBoundaryType NewBarOnSessionBoundaryType { get; }

    public ChartIntervalGenerator(DateTime time, Period period, ISessionsContainer sessionsContainer, TimeZone timeZone,
        NewBarOnSessionBoundaryType newBarOnSessionBoundaryType)
        : base(time, period, sessionsContainer, timeZone)
    {
        this.NewBarOnSessionBoundaryType = newBarOnSessionBoundaryType;
        this.sessions = new SessionTransitionMonitor(sessionsContainer);
        this.barCreator = HistoryItemBarCreator.CreateHistoryAggregator(period, this.sessions);
        this.MoveTo(time);
    }

    public override void MoveNext() => this.MoveTo(this.Current.To);

    private void MoveTo(DateTime time)
    {
        this.barCreator.StartDateTime = this.sessions.GetCurrentStartingPoint(time);
        this.barCreator.FindBarBorders(time, out var left, out var right);
        this.Current = new Interval<DateTime>(new DateTime(left, DateTimeKind.Utc), new DateTime(right + 1, DateTimeKind.Utc));
    }
}
