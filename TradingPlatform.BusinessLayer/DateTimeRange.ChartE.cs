namespace TradingPlatform.BusinessLayer
{
    public partial class DateTimeRange
    {
        /// <summary>The chart model's range change: a new length and form, as the (period, type) constructor sets them.</summary>
        public void SetRange(Period period, DateTimeRangeType type)
        {
            this.Period = period;
            if (type == DateTimeRangeType.Custom)
                this.SetRange(this.From, this.To);
            else
                this.RangeType = type;
        }
    }
}
