namespace TradingPlatform.BusinessLayer;

/// <summary>A range given by a period back from now, or a fixed From/To range (Custom).</summary>
public enum DateTimeRangeType
{
    Backward,
    Custom,
    Backwards = Backward,
    Previous = Backward,
    // its own value: after the aliases above it would count on from Backward and be Custom
    Current = 2,
    // the trades panel's names: a fixed range; the calendar period holding now (its start relative to now: "Today",
    // "This Month"); a period back from now (its end is now: "Last 7 Days")
    AbsolutePeriod = Custom,
    RelativeStart = Current,
    RelativeEnd = Backward,
    // the chart tools' names
    LastTimeRange = Backward,
    BackInTime = Backward,
    CurrentTime = Current,
    // the news panel's names: "Last hour"... (a period back from now), "Today" (the day holding now)
    CURRENT = Backward,
    UTC_DAY = Current,
    // the copy-trading panel's logs ranges (lct): the calendar period holding now; a period back from now
    Relative = Current,
    Absolute = Backward,
    // the chart model's range "none": the last deals only, no period back
    LastDeals = 50,
    // the week POC line's range: the calendar week holding now (it reads only the week's start)
    NextCalendarInterval = Current,
    // the account performance panel's names: a period back from now ("Last 7 Days", "Last Month")
    Actual = Backward,
    // the DOM sessions' ranges (007 Plugins/Shared/DomSessions): a period back from now; the calendar period holding now
    Continuous = Backward,
    Broken = Current,
    // the DOM volume-analysis column's ranges (007 src/_/VolumeAnalysisRenderer.cs): a period back from now; the trading session holding now
    Last = Backward,
    CurrentTradingSession = 51,
    // the DOM volume-profile table's default: the calendar period holding now, from its start on
    Forward = Current,
}

/// <summary>The From/To form of the range the date-range picker reads and sets.</summary>
public partial class DateTimeRange
{
    private DateTime from;
    private DateTime to;

    public DateTimeRangeType RangeType { get; private set; } = DateTimeRangeType.Backward;

    /// <summary>A fixed range (Custom).</summary>
    public DateTimeRange(DateTime from, DateTime to) => this.SetRange(from, to);

    /// <summary>A copy of another range (a period range stays relative to now).</summary>
    public DateTimeRange(DateTimeRange other)
    {
        this.Period = other.Period;
        this.RangeType = other.RangeType;
        this.from = other.from;
        this.to = other.to;
        this.offset = other.offset;
    }

    /// <summary>Start: the fixed start of a Custom range, else now (UTC) less the period.</summary>
    public DateTime From => this.RangeType == DateTimeRangeType.Custom ? this.from : this.RangeType == DateTimeRangeType.Current ? this.GetCurrentBounds().From : this.GetFrom(DateTime.UtcNow);

    /// <summary>End: the fixed end of a Custom range, else now (UTC).</summary>
    public DateTime To => this.RangeType == DateTimeRangeType.Custom ? this.to : this.RangeType == DateTimeRangeType.Current ? this.GetCurrentBounds().To : DateTime.UtcNow;

    /// <summary>Makes this a fixed (Custom) range of these bounds.</summary>
    public void SetRange(DateTime from, DateTime to)
    {
        this.from = from;
        this.to = to;
        this.RangeType = DateTimeRangeType.Custom;
    }
}
