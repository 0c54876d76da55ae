namespace TradingPlatform.BusinessLayer.Utils.IntervalGeneration;

/// <summary>
/// Walks the session ranges of a sessions container forward in time: Current is the range (UTC) that holds the time the
/// generator was moved to, or an empty range where that time lies outside every session.
/// </summary>
public class IntervalGenerator
{
    private readonly Period period;
    private readonly ISessionsContainer sessionsContainer;
    private readonly TimeZone timeZone;

    public Interval<DateTime> Current { get; protected set; }

    public IntervalGenerator(DateTime time, Period period, ISessionsContainer sessionsContainer, TimeZone timeZone)
    {
        this.period = period;
        this.sessionsContainer = sessionsContainer;
        this.timeZone = timeZone;
        this.MoveUntil(time);
    }

    /// <summary>Moves to the range that holds the time (UTC).</summary>
    public void MoveUntil(DateTime time)
    {
        var utc = DateTime.SpecifyKind(time, DateTimeKind.Utc);
        this.Current = this.sessionsContainer?.GetSessionInterval(utc) ?? Interval<DateTime>.Empty;
    }

    /// <summary>Moves to the range that follows the current one.</summary>
    public virtual void MoveNext() => this.MoveUntil(this.Current.To.AddTicks(1));
}
