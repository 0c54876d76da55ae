/*
 * A fixed set of bar sizes in which the panel can load history, each pairing a display name passed
 * through loc.key with a Period. The private constructor limits them to these seven instances.
 * PeriodManager lists them from shortest to longest and uses them as keys of its allowed-range
 * table, so each one needs an entry there.
 */
namespace StatMatrixPanel.PeriodManager
{
    using TradingPlatform.BusinessLayer;

    internal sealed class TimeFrame
    {
        public static readonly TimeFrame MIN1 = new TimeFrame(loc.key("1 minute"), new Period(BasePeriod.Minute, 1));
        public static readonly TimeFrame MIN5 = new TimeFrame(loc.key("5 minutes"), new Period(BasePeriod.Minute, 5));
        public static readonly TimeFrame MIN15 = new TimeFrame(loc.key("15 minutes"), new Period(BasePeriod.Minute, 15));
        public static readonly TimeFrame MIN30 = new TimeFrame(loc.key("30 minutes"), new Period(BasePeriod.Minute, 30));
        public static readonly TimeFrame HOUR1 = new TimeFrame(loc.key("1 hour"), new Period(BasePeriod.Hour, 1));
        public static readonly TimeFrame HOUR4 = new TimeFrame(loc.key("4 hours"), new Period(BasePeriod.Hour, 4));
        /// <summary>
        /// In PeriodManager, this time frame allows ranges from Day5 up to Year5.
        /// </summary>
        public static readonly TimeFrame DAY1 = new TimeFrame(loc.key("1 day"), new Period(BasePeriod.Day, 1));

        private TimeFrame(string tfName, Period period)
        {
            this.Name = tfName;
            this.Value = period;
        }

        public string Name { get; private set; }
        public Period Value { get; private set; }
    }
}
