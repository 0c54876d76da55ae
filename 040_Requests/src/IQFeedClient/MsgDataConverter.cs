/*
 * Converts text fields into nullable numbers, times and dates, giving null where a value can't be
 * read, and shifts times between UTC and one fixed time zone. The culture and zone are built once
 * in the static constructor from a.g values. ParseDateTime produces unspecified-kind values, which
 * is the kind ConvertToUtc(DateTime?) can treat as local to that zone.
 */
namespace IQFeedClient
{
    using System;
    using System.Globalization;
    using TradingPlatform.BusinessLayer;

    internal static class MsgDataConverter
    {
        private static readonly CultureInfo culture;

        private static readonly TimeZoneInfo exchangeTimeZone;

        /// <summary>
        /// If the zone id isn't found on the machine, FindSystemTimeZoneById throws, and every
        /// later use of this class fails with TypeInitializationException.
        /// </summary>
        static MsgDataConverter()
        {
            culture = new CultureInfo(a.g.낒냬());
            exchangeTimeZone = TimeZoneInfo.FindSystemTimeZoneById(a.g.낒납());
        }

        public static TimeSpan? ParseTimeSpan(string s)
        {
            // Uses the current culture and accepts forms such as "14:30:05" or "1.02:00:00" with a
            // day part.
            if (TimeSpan.TryParse(s, out var result))
            {
                return result;
            }

            return null;
        }

        public static double? ParseDouble(string s)
        {
            if (string.IsNullOrEmpty(s))
            {
                return null;
            }
            // NumberStyles.Number with the invariant culture accepts a sign, '.' as decimal point
            // and ',' group separators but no exponent, so "1,234.5" gives 1234.5.
            double.TryParse(s, NumberStyles.Number, CultureInfo.InvariantCulture, out var result);
            if (double.IsNaN(result))
            {
                return null;
            }
            return result;
        }

        public static int? ParseInt(string s)
        {
            if (int.TryParse(s, out var result))
            {
                return result;
            }
            return null;
        }

        public static long? ParseLong(string s)
        {
            try
            {
                if (long.TryParse(s, out var result))
                {
                    return result;
                }
                return null;
            }
            catch
            {
                return null;
            }
        }

        public static DateTime? ParseDateTime(string s)
        {
            // Formats are tried in order and the first match wins; DateTimeStyles.None leaves the
            // result's Kind unspecified.
            if (DateTime.TryParseExact(s, a.g.낒낷(), culture, DateTimeStyles.None, out var result))
            {
                return result;
            }
            if (DateTime.TryParseExact(s, a.g.낒냂(), culture, DateTimeStyles.None, out result))
            {
                return result;
            }
            if (DateTime.TryParseExact(s, a.g.낒낤(), culture, DateTimeStyles.None, out result))
            {
                return result;
            }
            if (DateTime.TryParseExact(s, a.g.낒냭(), culture, DateTimeStyles.None, out result))
            {
                return result;
            }
            return null;
        }

        public static int? ParseHexInt(string s)
        {
            try
            {
                // Hex text such as "1F" gives 31; values above 7FFFFFFF wrap, so "FFFFFFFF" gives
                // -1, and bad digits or more than eight digits are caught and give null.
                return Convert.ToInt32(s, fromBase: 16);
            }
            catch
            {
                return null;
            }
        }

        public static DateTime? ConvertToUtc(DateTime? d)
        {
            if (!d.HasValue)
            {
                return null;
            }
            // ConvertTimeToUtc throws for a time inside the zone's skipped hour at a
            // daylight-saving change, and for a value whose Kind doesn't match the zone.
            return TimeZoneInfo.ConvertTimeToUtc(d.Value, exchangeTimeZone);
        }

        public static TimeSpan? ConvertToUtc(TimeSpan? oTimeSpan)
        {
            if (!oTimeSpan.HasValue)
            {
                return null;
            }
            DateTime now = DateTime.UtcNow;
            // The time goes on today's UTC date so the zone's offset for that date applies.
            // Example: in a zone five hours behind UTC, 20:00 becomes 01:00 the next day and
            // TimeOfDay returns 01:00, dropping the date.
            now = TimeZoneInfo.ConvertTimeToUtc((now.Date + oTimeSpan.Value).SetKind(DateTimeKind.Unspecified), exchangeTimeZone);
            return now.TimeOfDay;
        }

        public static DateTime ConvertFromUtc(DateTime d)
        {
            // ConvertTimeFromUtc treats an unspecified Kind as UTC and throws for a Local value.
            return TimeZoneInfo.ConvertTimeFromUtc(d, exchangeTimeZone);
        }
    }
}
