using IQFeedVendor.DerivativeInfoParcer;

namespace IQFeedVendor
{
    /// <summary>
    /// The symbol and time helpers IQFeedVendor calls as extensions, joined to the part's DerivativeInfoParser and to
    /// the feed's exchange time (MsgDataConverter's zone is hidden; ExchangeTimeZone stands for it, UTC unless set).
    /// </summary>
    internal static class SymbolExtensions
    {
        public static TimeZoneInfo ExchangeTimeZone { get; set; } = TimeZoneInfo.Utc;

        public static FutureInformation GetFutureInfo(this string symbol) => string.IsNullOrEmpty(symbol) ? null : DerivativeInfoParser.ParseFutureName(symbol);

        public static OptionInformation GetOptionalInfo(this string symbol) => string.IsNullOrEmpty(symbol) ? null : DerivativeInfoParser.ParseFullOptionName(symbol);

        public static OptionInformation GetFutureOptionInfo(this string symbol) => string.IsNullOrEmpty(symbol) ? null : DerivativeInfoParser.ParseShortOptionName(symbol);

        /// <summary>The root of a contract name: without the leading '@' and the month letter and year digits at the end.</summary>
        public static string GetFutureRoot(this string symbol)
        {
            if (string.IsNullOrEmpty(symbol))
                return symbol;

            var s = symbol.TrimStart('@');
            var end = s.Length;
            while (end > 0 && char.IsDigit(s[end - 1]))
                end--;
            if (end < s.Length && end > 1 && "FGHJKMNQUVXZ".IndexOf(s[end - 1]) >= 0)
                end--;
            return s.Substring(0, end);
        }

        /// <summary>The root of an index-based contract's short name.</summary>
        public static string ParseRootFromShortName(this string shortName, string symbolType) => shortName.GetFutureRoot();

        /// <summary>
        /// Between the platform's UTC and the feed's exchange time: a UTC time becomes exchange time (for requests),
        /// any other time is read as exchange time and becomes UTC (for replies).
        /// </summary>
        public static DateTime ParseStockDateTime(this DateTime time)
        {
            if (time.Kind == DateTimeKind.Utc)
                return DateTime.SpecifyKind(TimeZoneInfo.ConvertTimeFromUtc(time, ExchangeTimeZone), DateTimeKind.Unspecified);

            return TimeZoneInfo.ConvertTimeToUtc(DateTime.SpecifyKind(time, DateTimeKind.Unspecified), ExchangeTimeZone);
        }

        public static DateTime? ParseStockDateTime(this DateTime? time) => time?.ParseStockDateTime();
    }
}
