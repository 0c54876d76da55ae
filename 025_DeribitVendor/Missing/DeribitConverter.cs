// Conversions between the exchange's values and the core's, written from DeribitMarketDataVendor's calls.
using System.Globalization;
using TradingPlatform.BusinessLayer;

namespace DeribitVendor
{
    internal static class DeribitConverter
    {
        public static AggressorFlag ToAggressorFlag(DeribitDirection direction) =>
            direction == DeribitDirection.Buy ? AggressorFlag.Buy : AggressorFlag.Sell;

        /// <summary>Chart resolution: minutes for minute and hour periods, "1D" for a day.</summary>
        public static string ToResolution(Period period) => period.BasePeriod switch
        {
            BasePeriod.Minute => period.PeriodMultiplier.ToString(CultureInfo.InvariantCulture),
            BasePeriod.Hour => (period.PeriodMultiplier * 60).ToString(CultureInfo.InvariantCulture),
            _ => "1D"
        };

        public static OptionType ToOptionType(DeribitOptionType type) => type == DeribitOptionType.Put ? OptionType.Put : OptionType.Call;

        /// <summary>The date itself, or the last earlier day that is none of the given week days.</summary>
        public static DateTime SkipDays(DateTime date, DayOfWeek[] days)
        {
            while (days.Contains(date.DayOfWeek))
                date = date.AddDays(-1);
            return date;
        }

        /// <summary>A commission rate (0.0005) as a percentage text (0.05%).</summary>
        public static string FormatCommission(decimal commission) =>
            (commission * 100m).ToString("0.####", CultureInfo.InvariantCulture) + "%";
    }
}
