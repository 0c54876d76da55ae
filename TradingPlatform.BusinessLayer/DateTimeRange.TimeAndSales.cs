namespace TradingPlatform.BusinessLayer;

public partial class DateTimeRange
{
    /// <summary>Makes this a range of the period back from now (Backward/Previous), the calendar period holding now
    /// (Current), or fixed at the period's current bounds (Custom).</summary>
    public void SetRange(Period period, DateTimeRangeType type)
    {
        this.Period = period;
        this.offset = null;
        this.RangeType = type == DateTimeRangeType.Custom ? DateTimeRangeType.Backward : type;
        if (type == DateTimeRangeType.Custom)
            this.SetRange(this.From, this.To);
    }
}
