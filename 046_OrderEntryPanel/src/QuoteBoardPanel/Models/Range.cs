/*
 * Defines the ten bar time ranges a quote board offers, from one minute to one year. Each is a
 * shared instance that pairs a label and a short label with a Period. GetAllowedRanges fixes their
 * order, and GetRangeByPeriod maps a Period back to its instance.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using static TradingPlatform.BusinessLayer.loc;

namespace QuoteBoardPanel.Models
{
    internal class Range : IDropDownItem<Period>, IComparable
    {
        public string Name { get; private set; }
        public Period ValueType { get; private set; }
        public string ShortName { get; private set; }

        public static readonly Range Min1 = new Range(key("1 minute"), key("1m"), new Period(BasePeriod.Minute, 1));
        public static readonly Range Min5 = new Range(key("5 minutes"), key("5m"), new Period(BasePeriod.Minute, 5));
        public static readonly Range Min15 = new Range(key("15 minutes"), key("15m"), new Period(BasePeriod.Minute, 15));
        public static readonly Range Min30 = new Range(key("30 minutes"), key("30m"), new Period(BasePeriod.Minute, 30));
        public static readonly Range Hour1 = new Range(key("1 hour"), key("1H"), new Period(BasePeriod.Hour, 1));
        public static readonly Range Hours4 = new Range(key("4 hours"), key("4H"), new Period(BasePeriod.Hour, 4));
        public static readonly Range Day1 = new Range(key("1 day"), key("1D"), new Period(BasePeriod.Day, 1));
        public static readonly Range Week1 = new Range(key("1 week"), key("1W"), new Period(BasePeriod.Week, 1));
        public static readonly Range Month1 = new Range(key("1 month"), key("1M"), new Period(BasePeriod.Month, 1));
        public static readonly Range Year1 = new Range(key("1 year"), key("1Y"), new Period(BasePeriod.Year, 1));

        private Range(string rangeName, string shortName, Period period)
        {
            Name = rangeName;
            ShortName = shortName;
            ValueType = period;
        }

        /// <summary>
        /// Returns a new list on each call, ordered from Min1 up to Year1; the elements are the
        /// shared instances.
        /// </summary>
        internal static IList<Range> GetAllowedRanges()
        {
            return new List<Range>
            {
                Min1,
                Min5,
                Min15,
                Min30,
                Hour1,
                Hours4,
                Day1,
                Week1,
                Month1,
                Year1
            };
        }

        /// <summary>
        /// Returns 0 only for the same name and an equal Period. A null argument, a non-Range
        /// argument or another name always gives 1.
        /// </summary>
        public int CompareTo(object obj)
        {
            var rb = obj as Range;

            if (rb == null)
                return 1;

            if (rb.Name != this.Name)
                return 1;

            return rb.ValueType.CompareTo(this.ValueType);
        }

        /// <summary>
        /// Matches where Period.CompareTo returns 0, so a 5-minute Period finds Min5. A period with
        /// no listed range, such as 2 hours, throws InvalidOperationException.
        /// </summary>
        internal static Range GetRangeByPeriod(Period value)
        {
            return GetAllowedRanges().First(r => r.ValueType.CompareTo(value) == 0);
        }
    }
}
