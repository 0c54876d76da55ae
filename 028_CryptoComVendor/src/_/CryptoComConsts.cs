/*
 * Holds the connection's fixed display names, settings group labels and limits, plus four client
 * settings built in advance for sandbox and production on the spot and derivative endpoints. The
 * converter extensions translate periods, sides, time-in-force values and order statuses between
 * the platform's business types and the exchange API enums. Each converter throws
 * ArgumentException for a value with no counterpart, with that value appended to the message.
 */
using CryptoComVendor.API.Enums;

namespace 넌
{
    internal class CryptoComConsts
    {
        internal const string VendorName = ("Crypto.com");

        internal const string DefaultAccountId = ("1");

        internal const string TradingAccountName = ("Trading account");

        internal const string TradingInfoGroup = ("#20.Trading info");

        internal const string AccountActivityGroup = ("#40.Account activity");

        internal const string InfoGroup = ("Info");

        internal const string TradingGroup = ("Trading");

        /// <summary>
        /// Built once when the class is first used, and the properties below return these same
        /// instances on every access.
        /// </summary>
        private static readonly ClientSettings sandboxSpotClientSettings = new ClientSettings(a.o.냎(), a.o.낰(), a.o.낣());

        private static readonly ClientSettings productionSpotClientSettings = new ClientSettings(a.o.냯(), a.o.냬(), a.o.납());

        private static readonly ClientSettings sandboxDerivativeClientSettings = new ClientSettings(a.o.낷(), a.o.냂(), a.o.낤());

        private static readonly ClientSettings productionDerivativeClientSettings = new ClientSettings(a.o.냭(), a.o.너(), a.o.난());

        internal static ClientSettings SandboxSpotClientSettings => sandboxSpotClientSettings;

        internal static ClientSettings ProductionSpotClientSettings => productionSpotClientSettings;

        internal static ClientSettings SandboxDerivativeClientSettings => sandboxDerivativeClientSettings;

        internal static ClientSettings ProductionDerivativeClientSettings => productionDerivativeClientSettings;

        public const string ApiKey = ("ApyKey");

        public const string Secret = ("Secret");

        public const string SpotExchange = ("Spot exchange");

        public const string SupportMarginExchange = ("Support margin exchange");

        public const string DerivativeExchange = ("Derivative exchange");

        public const string GeneralGroup = "#10.General";

        public const string QuantowerTag = ("quantower");

        public const int ClientOrderIdLength = (36);

        internal const int DefaultLimit = 300;
    }

    internal static class CryptoComConverters
    {
        /// <summary>
        /// Checks the period against each supported platform period in turn and returns the first
        /// match. A week maps to Day7, and a two-week period, built here from BasePeriod.Week and
        /// 2, maps to Day14. Any other period, such as two minutes, throws.
        /// </summary>
        internal static CryptoComPeriod ToCryptoComPeriod(this TradingPlatform.BusinessLayer.Period period)
        {
            if (period == TradingPlatform.BusinessLayer.Period.MIN1)
            {
                return CryptoComPeriod.Min1;
            }

            if (period == TradingPlatform.BusinessLayer.Period.MIN5)
            {
                return CryptoComPeriod.Min5;
            }

            if (period == TradingPlatform.BusinessLayer.Period.MIN15)
            {
                return CryptoComPeriod.Min15;
            }

            if (period == TradingPlatform.BusinessLayer.Period.MIN30)
            {
                return CryptoComPeriod.Min30;
            }

            if (period == TradingPlatform.BusinessLayer.Period.HOUR1)
            {
                return CryptoComPeriod.Hour1;
            }

            if (period == TradingPlatform.BusinessLayer.Period.HOUR4)
            {
                return CryptoComPeriod.Hour4;
            }

            if (period == TradingPlatform.BusinessLayer.Period.HOUR6)
            {
                return CryptoComPeriod.Hour6;
            }

            if (period == TradingPlatform.BusinessLayer.Period.HOUR12)
            {
                return CryptoComPeriod.Hour12;
            }

            if (period == TradingPlatform.BusinessLayer.Period.DAY1)
            {
                return CryptoComPeriod.Day1;
            }

            if (period == TradingPlatform.BusinessLayer.Period.WEEK1)
            {
                return CryptoComPeriod.Day7;
            }

            if (period == new TradingPlatform.BusinessLayer.Period(TradingPlatform.BusinessLayer.BasePeriod.Week, 2))
            {
                return CryptoComPeriod.Day14;
            }

            if (period == TradingPlatform.BusinessLayer.Period.MONTH1)
            {
                return CryptoComPeriod.Month1;
            }

            throw new ArgumentException(a.o.냣() + period);
        }

        internal static TradingPlatform.BusinessLayer.Side ToTradingSide(this CryptoComSide side) => side switch
        {
            CryptoComSide.Buy => TradingPlatform.BusinessLayer.Side.Buy,
            CryptoComSide.Sell => TradingPlatform.BusinessLayer.Side.Sell,
            _ => throw new ArgumentException(a.o.넎() + side),
        };

        /// <summary>
        /// Only GTC, FOK and IOC have counterparts, and ToCryptoComTimeInForce maps the same three
        /// back.
        /// </summary>
        internal static TradingPlatform.BusinessLayer.TimeInForce ToTradingTimeInForce(this CryptoComTimeInForce timeInForce) => timeInForce switch
        {
            CryptoComTimeInForce.GTC => TradingPlatform.BusinessLayer.TimeInForce.GTC,
            CryptoComTimeInForce.FOK => TradingPlatform.BusinessLayer.TimeInForce.FOK,
            CryptoComTimeInForce.IOC => TradingPlatform.BusinessLayer.TimeInForce.IOC,
            _ => throw new ArgumentException(a.o.냤() + timeInForce),
        };

        /// <summary>
        /// The result depends on the filled amount as well as the status. Active becomes
        /// PartiallyFilled once any quantity has filled, so CumulativeQuantity 0.5 gives
        /// PartiallyFilled while 0 gives Opened. New and Pending both become Opened, and Rejected
        /// and Expired both become Refused.
        /// </summary>
        internal static TradingPlatform.BusinessLayer.OrderStatus ToOrderStatus(this 냶.ITradingOrder order) => order.Status switch
        {
            CryptoComOrderStatus.New or CryptoComOrderStatus.Pending => TradingPlatform.BusinessLayer.OrderStatus.Opened,

            CryptoComOrderStatus.Active => order.CumulativeQuantity > 0 ? TradingPlatform.BusinessLayer.OrderStatus.PartiallyFilled : TradingPlatform.BusinessLayer.OrderStatus.Opened,
            CryptoComOrderStatus.Rejected or CryptoComOrderStatus.Expired => TradingPlatform.BusinessLayer.OrderStatus.Refused,
            CryptoComOrderStatus.Cancelled => TradingPlatform.BusinessLayer.OrderStatus.Cancelled,
            CryptoComOrderStatus.Filled => TradingPlatform.BusinessLayer.OrderStatus.Filled,

            _ => throw new ArgumentException(a.o.냡() + order.Status),
        };

        /// <summary>
        /// StopLoss and TakeProfit are sent with the same API string, as are StopLimit and
        /// TakeProfitLimit, so the type string alone does not tell these pairs apart.
        /// </summary>
        internal static string ToApiString(this CryptoComOrderType orderType) => orderType switch
        {
            CryptoComOrderType.Market => a.o.낙(),
            CryptoComOrderType.Limit => a.o.낗(),
            CryptoComOrderType.StopLoss => a.o.냕(),
            CryptoComOrderType.StopLimit => a.o.냀(),
            CryptoComOrderType.TakeProfit => a.o.냕(),
            CryptoComOrderType.TakeProfitLimit => a.o.냀(),
            _ => throw new ArgumentException(a.o.냞() + orderType),
        };

        /// <summary>
        /// The reverse of ToTradingSide. Only Buy and Sell are mapped, and every other side throws.
        /// </summary>
        internal static CryptoComSide ToCryptoComSide(this TradingPlatform.BusinessLayer.Side side) => side switch
        {
            TradingPlatform.BusinessLayer.Side.Buy => CryptoComSide.Buy,
            TradingPlatform.BusinessLayer.Side.Sell => CryptoComSide.Sell,
            _ => throw new ArgumentException(a.o.냼() + side),
        };

        internal static CryptoComTimeInForce ToCryptoComTimeInForce(this TradingPlatform.BusinessLayer.TimeInForce timeInForce) => timeInForce switch
        {
            TradingPlatform.BusinessLayer.TimeInForce.GTC => CryptoComTimeInForce.GTC,
            TradingPlatform.BusinessLayer.TimeInForce.FOK => CryptoComTimeInForce.FOK,
            TradingPlatform.BusinessLayer.TimeInForce.IOC => CryptoComTimeInForce.IOC,
            _ => throw new ArgumentException(a.o.넄() + timeInForce),
        };

        /// <summary>
        /// Formats a double using the invariant culture.
        /// </summary>
        internal static string ToInvariantString(this double value) => value.ToString(System.Globalization.CultureInfo.InvariantCulture);

        // Function to convert DateTime to Unix time with nanoseconds
        internal static long ToUnixTimeNanoseconds(this DateTime dateTime)
        {
            // The dateTime's Kind is not consulted, so its ticks are taken as they stand. One
            // second after the epoch gives 10,000,000 ticks and therefore 1,000,000,000
            // nanoseconds, and the product fits in a long only within about 292 years of the
            // epoch.
            DateTime epoch = new DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc);

            TimeSpan elapsed = dateTime - epoch;

            // Convert to nanoseconds (1 tick = 100 nanoseconds)
            long nanoseconds = elapsed.Ticks * 100;

            return nanoseconds;
        }
    }
}
