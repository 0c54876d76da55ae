/*
 * A fixed catalogue of history lengths the panel can request, each pairing a display name passed
 * through loc.key with a Period. The private constructor makes these seventeen instances the only
 * ones, so code may compare them by reference. PeriodManager.AvailableRange lists them all from
 * shortest to longest, and its relations table uses them as the bounds for each time frame. Min30
 * and TimeFrame.MIN30 share the same Period value but live in separate lists, so GetRangeByValue
 * and GetTfByValue never confuse them.
 */
namespace StatMatrixPanel.PeriodManager
{
    using TradingPlatform.BusinessLayer;

    internal sealed class Range
    {
        /// <summary>
        /// The smallest range; in PeriodManager it is the lower bound for MIN1 only.
        /// </summary>
        public static readonly Range Min30 = new Range(loc.key("30 minute"), new Period(BasePeriod.Minute, 30));
        public static readonly Range Hour1 = new Range(loc.key("1 hour"), new Period(BasePeriod.Hour, 1));
        public static readonly Range Hour2 = new Range(loc.key("2 hour"), new Period(BasePeriod.Hour, 2));
        public static readonly Range Hour4 = new Range(loc.key("4 hour"), new Period(BasePeriod.Hour, 4));
        public static readonly Range Hour6 = new Range(loc.key("6 hour"), new Period(BasePeriod.Hour, 6));
        public static readonly Range Hour12 = new Range(loc.key("12 hour"), new Period(BasePeriod.Hour, 12));
        public static readonly Range Day1 = new Range(loc.key("1 day"), new Period(BasePeriod.Day, 1));
        public static readonly Range Day3 = new Range(loc.key("3 days"), new Period(BasePeriod.Day, 3));
        public static readonly Range Day5 = new Range(loc.key("5 days"), new Period(BasePeriod.Day, 5));
        public static readonly Range Day10 = new Range(loc.key("10 days"), new Period(BasePeriod.Day, 10));
        public static readonly Range Day20 = new Range(loc.key("20 days"), new Period(BasePeriod.Day, 20));
        public static readonly Range Month1 = new Range(loc.key("1 month"), new Period(BasePeriod.Month, 1));
        public static readonly Range Month3 = new Range(loc.key("3 months"), new Period(BasePeriod.Month, 3));
        public static readonly Range Month6 = new Range(loc.key("6 months"), new Period(BasePeriod.Month, 6));
        public static readonly Range Year1 = new Range(loc.key("1 year"), new Period(BasePeriod.Year, 1));
        public static readonly Range Year3 = new Range(loc.key("3 years"), new Period(BasePeriod.Year, 3));
        /// <summary>
        /// The largest range; it is the upper bound for both HOUR4 and DAY1.
        /// </summary>
        public static readonly Range Year5 = new Range(loc.key("5 years"), new Period(BasePeriod.Year, 5));

        private Range(string rangeName, Period period)
        {
            this.Name = rangeName;
            this.Value = period;
        }

        public string Name { get; private set; }
        public Period Value { get; private set; }
    }
}
