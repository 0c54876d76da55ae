/*
 * Splits a requested history time range into chunks no longer than a fixed span per candle period,
 * or into calendar months. The span table is filled once in the static constructor and also
 * supplies the list of supported periods. The per-period split trims each chunk's end so that
 * consecutive chunks do not share a boundary bar. Periods not in the table, and base periods other
 * than Month in the monthly overload, raise ArgumentException.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;

namespace DxFeedVendor.API
{
    class DxFeedCandleHistoryRangeManager
    {
        /// <summary>
        /// Longest time span one chunk may cover, keyed by period; only the exact periods listed in
        /// the static constructor are keys.
        /// </summary>
        private readonly static Dictionary<Period, TimeSpan> allowedTimeRangeByPeriod;

        static DxFeedCandleHistoryRangeManager()
        {
            allowedTimeRangeByPeriod = new Dictionary<Period, TimeSpan>();
            allowedTimeRangeByPeriod[Period.TICK1] = TimeSpan.FromDays(1);
            allowedTimeRangeByPeriod[Period.SECOND1] = TimeSpan.FromDays(3);
            allowedTimeRangeByPeriod[Period.MIN1] = TimeSpan.FromDays(30);
            allowedTimeRangeByPeriod[Period.MIN5] = TimeSpan.FromDays(30);
            allowedTimeRangeByPeriod[Period.MIN10] = TimeSpan.FromDays(30);
            allowedTimeRangeByPeriod[Period.MIN15] = TimeSpan.FromDays(30);
            allowedTimeRangeByPeriod[Period.MIN30] = TimeSpan.FromDays(30);
            allowedTimeRangeByPeriod[Period.HOUR1] = TimeSpan.FromDays(180);
            allowedTimeRangeByPeriod[Period.DAY1] = TimeSpan.FromDays(500);
            allowedTimeRangeByPeriod[Period.WEEK1] = TimeSpan.FromDays(500);
            allowedTimeRangeByPeriod[Period.MONTH1] = TimeSpan.FromDays(5000);
            allowedTimeRangeByPeriod[Period.YEAR1] = TimeSpan.FromDays(5000);
        }

        public static IEnumerable<Period> GetAvailablePeriods()
        {
            return allowedTimeRangeByPeriod.Keys;
        }

        /// <summary>
        /// Breaks from..to into chunks of at most the span for the period, for example 30 days for
        /// MIN1, so a 45-day MIN1 request becomes a 30-day chunk and a 15-day chunk.
        /// </summary>
        public static IEnumerable<Interval<DateTime>> SplitTimeRange(Period period, DateTime from, DateTime to)
        {
            // Every tick-based period, whatever its multiplier, uses the TICK1 limit; all other
            // periods must appear in the table exactly as given.
            var key = period.BasePeriod == BasePeriod.Tick
                ? Period.TICK1
                : period;

            if (!allowedTimeRangeByPeriod.TryGetValue(key, out var timeRange))
            {
                throw new ArgumentException($"SplitTimeRange: Unsupported period - {period}");
            }

            var splittedRanges = new Interval<DateTime>(from, to).Split(timeRange, true);
            // A single chunk is returned as Split produced it, with no end trimming.
            if (splittedRanges.Count() == 1)
            {
                return splittedRanges;
            }

            var resultRanges = new List<Interval<DateTime>>();
            foreach (var splittedRange in splittedRanges)
            {
                var rangeFrom = splittedRange.From;
                DateTime rangeTo;
                if (splittedRange == splittedRanges.Last())
                {
                    rangeTo = splittedRange.To;
                }
                else
                {
                    // Every chunk except the last ends one period earlier, e.g. for MIN1 a chunk
                    // ending at 10:00 now ends at 09:59.
                    rangeTo = splittedRange.To.AddTicks(-period.Ticks);
                }

                // If the period is longer than the chunk, the trim would put the end at or before
                // the start; the untrimmed end is kept instead.
                if (rangeFrom >= rangeTo)
                {
                    rangeTo = splittedRange.To;
                }
                resultRanges.Add(new Interval<DateTime>(rangeFrom, rangeTo));
            }
            return resultRanges;
        }

        /// <summary>
        /// Cuts from..to into calendar-month pieces: the first piece starts at from, each later one
        /// starts one tick after the previous end, and each ends one tick before the next month
        /// begins (in UTC), with the final end clamped to to. Example: mid-January to 10 March
        /// gives mid-January to end of January, all of February, and 1 to 10 March.
        /// </summary>
        public static IEnumerable<Interval<DateTime>> SplitTimeRange(BasePeriod basePeriod, DateTime from, DateTime to)
        {
            if (basePeriod != BasePeriod.Month)
            {
                throw new ArgumentException($"Unsupported base period.");
            }

            var resultRanges = new List<Interval<DateTime>>();
            // MinValue serves as the first-pass marker, so the first piece starts at from and each
            // later piece starts right after the previous end.
            var rangeFrom = DateTime.MinValue;
            var rangeTo = DateTime.MinValue;
            do
            {
                if (rangeFrom == DateTime.MinValue)
                {
                    rangeFrom = from;
                }
                else
                {
                    rangeFrom = rangeTo.AddTicks(1);
                }

                if (basePeriod == BasePeriod.Month)
                {
                    var month = new DateTime(rangeFrom.Year, rangeFrom.Month, 1, 0, 0, 0, DateTimeKind.Utc);
                    month = month.AddMonths(1);
                    rangeTo = month.AddTicks(-1);
                }

                if (rangeTo > to)
                {
                    rangeTo = to;
                }

                resultRanges.Add(new Interval<DateTime>(rangeFrom, rangeTo));
            } while (rangeTo != to && rangeTo < to);
            return resultRanges;
        }
    }
}
