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

namespace TradingPlatform.BusinessLayer
{
    public abstract partial class HistoryAggregation
    {
        /// <summary>The aggregation the vendor serves as it is (this one), or null where its history is built from
        /// another: the vendor's metadata lists the aggregation's kind, and for time and tick bars its period and
        /// history type (the chart model picks a history type the vendor serves).</summary>
        public virtual HistoryAggregation GetAggregationToDirectDownload(HistoryMetadata metadata, ISessionsContainer sessionsContainer, NewBarOnSessionBoundaryType newBarOnSessionBoundary)
        {
            if (metadata == null || metadata.AllowedAggregations == null || !metadata.AllowedAggregations.Contains(this.Name))
                return null;
            if (this is HistoryAggregationTime)
            {
                var periods = metadata.AllowedPeriodsHistoryAggregationTime ?? System.Array.Empty<Period>();
                var types = metadata.AllowedHistoryTypesHistoryAggregationTime ?? System.Array.Empty<HistoryType>();
                if (periods.Length > 0 && !periods.Contains(this.GetPeriod) || types.Length > 0 && !types.Contains(this.HistoryType))
                    return null;
            }
            else if (this is HistoryAggregationTick)
            {
                var types = metadata.AllowedHistoryTypesHistoryAggregationTick ?? System.Array.Empty<HistoryType>();
                if (types.Length > 0 && !types.Contains(this.HistoryType))
                    return null;
            }
            return this;
        }
    }
}
