namespace IQFeedVendor
{
    /// <summary>
    /// The part's named constants (regular expressions, month keys, symbol-mapping keys, message type tags). Their texts
    /// are not in the repository; each member returns a marker made from its own name, as the hidden tables do.
    /// Written from the callers in DerivativeInfoParser and CollectionOfSymbol.
    /// </summary>
    internal static class IQConstants
    {
        public static readonly string ExpirationAndStrikePriceSeparator = "{ExpirationAndStrikePriceSeparator}";
        public static readonly string FuturePrimaryRegExp = "{FuturePrimaryRegExp}";
        public static readonly string ShortNameFutureRegExp = "{ShortNameFutureRegExp}";
        public static readonly string HFContinuousConversionSymbol = "{HFContinuousConversionSymbol}";

        internal static class HFSymbolMapping
        {
            public static readonly string Continuous = "{Continuous}";
            public static readonly string ContinuousConversion = "{ContinuousConversion}";
            public static readonly string ContinuousFuture = "{ContinuousFuture}";
        }

        internal static class InputRequestToServer
        {
            public static readonly string Depth = "{Depth}";
        }

        internal static class OptionMessageType
        {
            public static readonly string Option = "{Option}";
        }

        internal static class QuoteMessageType
        {
            public static readonly string Last = "{Last}";
            public static readonly string Quote = "{Quote}";
        }

        internal static class MonthsCoresponding
        {
            public static readonly string DecemberMonthPrimaryColumn = "{DecemberMonthPrimaryColumn}";
            public static readonly string DecemberMonthSecondaryColumn = "{DecemberMonthSecondaryColumn}";
            public static readonly string FirstQuartalMonthKey = "{FirstQuartalMonthKey}";
            public static readonly string SecondQuartalMonthKey = "{SecondQuartalMonthKey}";
            public static readonly string ThirdQuartalMonthKey = "{ThirdQuartalMonthKey}";
            public static readonly string FourthQuartalMonthKey = "{FourthQuartalMonthKey}";
            public static readonly string FutureExpirationMonth = "{FutureExpirationMonth}";
            public static readonly string FutureExpirationYear = "{FutureExpirationYear}";
            public static readonly string JuneMonthPrimaryColumn = "{JuneMonthPrimaryColumn}";
            public static readonly string JuneMonthSecondaryColumn = "{JuneMonthSecondaryColumn}";
            public static readonly string MarchMonthPrimaryColumn = "{MarchMonthPrimaryColumn}";
            public static readonly string MarchMonthSecondaryColumn = "{MarchMonthSecondaryColumn}";
            public static readonly string SeptemberMonthPrimaryColumn = "{SeptemberMonthPrimaryColumn}";
            public static readonly string SeptemberMonthSecondaryColumn = "{SeptemberMonthSecondaryColumn}";
        }
    }
}
