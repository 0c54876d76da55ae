// Chart centre: the "previous session" side profiles' clock: another clock's time moved by a number of
// periods (e.g. one day back), absent from the repository; written from the side profile's calls.
using System;
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    internal sealed class ShiftedDateTimeProvider : ICurrentDateTimeProvider
    {
        private ICurrentDateTimeProvider provider;
        private readonly Period period;
        private readonly int shift;

        public ShiftedDateTimeProvider(ICurrentDateTimeProvider provider, Period period, int shift)
        {
            this.provider = provider;
            this.period = period;
            this.shift = shift;
        }

        /// <summary>The clock's time moved by the shift in periods (months and years by the calendar).</summary>
        public DateTime DateTimeUtcNow
        {
            get
            {
                var now = this.provider?.DateTimeUtcNow ?? Core.Instance.TimeUtils.DateTimeUtcNow;
                int count = this.shift * Math.Max(1, this.period.PeriodMultiplier);
                return this.period.BasePeriod switch
                {
                    BasePeriod.Month => now.AddMonths(count),
                    BasePeriod.Year => now.AddYears(count),
                    _ => now.AddTicks(this.period.Duration.Ticks * this.shift),
                };
            }
        }

        /// <summary>Follows another clock, keeping the shift.</summary>
        public void Update(ICurrentDateTimeProvider provider) => this.provider = provider;
    }
}
