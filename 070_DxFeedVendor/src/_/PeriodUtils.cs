/*
 * Splits a requested time range into intervals for history requests. Each supported period maps to
 * the longest span one interval may cover, and the keys of that map are the periods reported as
 * supported. The month overload instead cuts the range along calendar months in UTC.
 */
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;

namespace 냡
{
	internal class PeriodUtils
	{
		private static readonly Dictionary<Period, TimeSpan> CACHED_PERIODS;
		static PeriodUtils()
		{
			CACHED_PERIODS = new Dictionary<Period, TimeSpan>();
			CACHED_PERIODS[Period.TICK1] = TimeSpan.FromDays(1);
			CACHED_PERIODS[Period.SECOND1] = TimeSpan.FromDays(3);
			CACHED_PERIODS[Period.MIN1] = TimeSpan.FromDays(30);
			CACHED_PERIODS[Period.MIN5] = TimeSpan.FromDays(30);
			CACHED_PERIODS[Period.MIN10] = TimeSpan.FromDays(30);
			CACHED_PERIODS[Period.MIN15] = TimeSpan.FromDays(30);
			CACHED_PERIODS[Period.MIN30] = TimeSpan.FromDays(30);
			CACHED_PERIODS[Period.HOUR1] = TimeSpan.FromDays(180);
			CACHED_PERIODS[Period.DAY1] = TimeSpan.FromDays(500);
			CACHED_PERIODS[Period.WEEK1] = TimeSpan.FromDays(500);
			CACHED_PERIODS[Period.MONTH1] = TimeSpan.FromDays(5000);
			CACHED_PERIODS[Period.YEAR1] = TimeSpan.FromDays(5000);
		}

		public static IEnumerable<Period> GetSupportedPeriods() => CACHED_PERIODS.Keys;

		public static IEnumerable<Interval<DateTime>> GetIntervals(Period period, DateTime fromTime, DateTime toTime)
		{
			// Any tick-based period uses the one-day chunk length of TICK1; any other period must
			// be in the map or the call throws.
			var p = period.BasePeriod == BasePeriod.Tick ? Period.TICK1 : period;

			if (!CACHED_PERIODS.TryGetValue(p, out var cachedPeriod))
				throw new ArgumentException($"{Namespaces.원_ᵴ}{period}");

			var intervals = new Interval<DateTime>(fromTime, toTime).Split(cachedPeriod, true);

			if (intervals.Count() == 1)
				return intervals;

			var result = new List<Interval<DateTime>>();

			foreach (var item in intervals)
			{
				var from = item.From;
				// Every interval but the last ends one period early so a boundary moment is not
				// requested twice: for MIN1, a chunk ending at 00:00 ends at 23:59 instead.
				var to = item == intervals.Last()
					? item.To //date to is always to.Date+1 with time 00:00:00.0000 so don't shift it back
					: item.To.AddTicks(-period.Ticks);
				if (from >= to) //this can happen if period == 1 second and time.Millisecond > 0
					to = item.To;
				result.Add(new Interval<DateTime>(from, to));
			}

			return result;
		}

		public static IEnumerable<Interval<DateTime>> GetIntervals(BasePeriod period, DateTime fromTime, DateTime toTime)
		{
			if (!period.Equals(BasePeriod.Month))
				throw new ArgumentException(Namespaces.원_ᵹ);

			var result = new List<Interval<DateTime>>();

			var from = default(DateTime);
			var to = default(DateTime);

			do
			{
				if (from == default)
					from = fromTime;
				else
					from = to.AddTicks(1);

				if (period.Equals(BasePeriod.Month))
				{
					// Month end is the first of the next month minus one tick; e.g. from Jan 15 to
					// Mar 10 gives Jan 15 to Jan 31 23:59:59.9999999, then Feb 1 to the end of
					// Feb, then Mar 1 to Mar 10, each interval starting one tick after the
					// previous end.
					var temp = new DateTime(from.Year, from.Month, 1, 0, 0, 0, DateTimeKind.Utc);
					temp = temp.AddMonths(1);
					to = temp.AddTicks(-1);
				}
				if (to > toTime)
					to = toTime;

				result.Add(new Interval<DateTime>(from, to));

			} while (to != toTime && to < toTime);

			return result;

		}
	}
}
