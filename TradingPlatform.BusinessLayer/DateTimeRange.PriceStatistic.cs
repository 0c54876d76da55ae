namespace TradingPlatform.BusinessLayer;

// 046's price statistic panel.
public partial class DateTimeRange
{
    /// <summary>Makes this a range of the period back from now, as new DateTimeRange(period) is.</summary>
    public void SetRange(Period period) => this.SetRange(period, DateTimeRangeType.Backward);
}
