namespace TradingPlatform.BusinessLayer
{
    public abstract partial class HistoryAggregation
    {
        /// <summary>How a chart's time scale places the bars: time bars by time, others bar by bar.</summary>
        public virtual TimeScaleType TimeScaleType => this is HistoryAggregationTime ? TimeScaleType.Time : TimeScaleType.Ticks;

        /// <summary>A bar time as the chart shows it for this aggregation: the date for day bars and longer, minutes
        /// for minute and hour bars, seconds for second bars, milliseconds for tick-built bars.</summary>
        public virtual string FormatTime(System.DateTime time)
        {
            var period = this.GetPeriod;
            if (this.TimeScaleType == TimeScaleType.Time)
            {
                switch (period.BasePeriod)
                {
                    case BasePeriod.Day:
                    case BasePeriod.Week:
                    case BasePeriod.Month:
                    case BasePeriod.Year:
                        return time.ToString("dd.MM.yyyy", System.Globalization.CultureInfo.InvariantCulture);
                    case BasePeriod.Minute:
                    case BasePeriod.Hour:
                        return time.ToString("dd.MM.yyyy HH:mm", System.Globalization.CultureInfo.InvariantCulture);
                    case BasePeriod.Second:
                        return time.ToString("dd.MM.yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture);
                }
            }
            return time.ToString("dd.MM.yyyy HH:mm:ss.fff", System.Globalization.CultureInfo.InvariantCulture);
        }
    }
}
