// Members of the QUAREVIA vendor that its files call and no file holds: the report kinds, the cache item of a
// bracket order, the conversions between the API's decimal (significand, exponent) and double, and the session
// offset conversion.
using System;
using System.Collections.Generic;

namespace QUAREVIAVendor
{
    public sealed partial class QUAREVIAVendor
    {
        /// <summary>The reports GetReportsMetaData offers (their ids).</summary>
        private enum ReportType
        {
            Trades = 1,
            Executions = 2,
        }
    }

    /// <summary>A bracket's main order and its child orders (by chain order id), kept until the main order ends.</summary>
    internal sealed class BracketsCacheItem
    {
        public Order2.OrderStatus MainOrder { get; set; }

        public Dictionary<string, Order2.OrderStatus> Brackets { get; } = new();
    }

    internal static class QUAREVIATypeConvertors
    {
        /// <summary>significand × 10^exponent; an absent value is 0.</summary>
        public static double ToDouble(this Quarevia.Decimal value)
        {
            if (value == null)
                return 0;

            return (double)((decimal)value.Significand * (decimal)Math.Pow(10, value.Exponent));
        }

        /// <summary>The shortest significand/exponent pair for the value (e.g. 1.25 → 125, -2).</summary>
        public static Quarevia.Decimal ToQUAREVIADecimal(this double value)
        {
            decimal d = (decimal)value;
            int exponent = 0;
            while (d != decimal.Truncate(d))
            {
                d *= 10;
                exponent--;
            }
            while (d != 0 && d % 10 == 0)
            {
                d /= 10;
                exponent++;
            }

            return new Quarevia.Decimal { Significand = (long)d, Exponent = exponent };
        }

        /// <summary>A session offset (ms from the day's start) as a time of day.</summary>
        public static TimeSpan GetSessionTimeFromOffset(this long offset)
        {
            long ms = offset % (long)TimeSpan.FromDays(1).TotalMilliseconds;
            if (ms < 0)
                ms += (long)TimeSpan.FromDays(1).TotalMilliseconds;

            return TimeSpan.FromMilliseconds(ms);
        }
    }
}

namespace QUAREVIAVendor
{
    using System.Text.RegularExpressions;
    using TradingPlatform.BusinessLayer.Utils;
    using TradingPlatform.BusinessLayer.Utils.Storage.InMemory;

    public sealed partial class QUAREVIAVendor
    {
        /// <summary>A futures maturity code such as "Z25" (set by the static constructor).</summary>
        private static readonly Regex parceMaturityDateRegex;
    }

    /// <summary>
    /// The execution instruction the order types' "Algorithmic" selector offers; its value is sent as the order's
    /// execution instruction (2 iceberg, 4 trailing, as QUAREVIAVendor.OrderRequests.cs reads them).
    /// </summary>
    internal enum AlgorithmOrderType
    {
        None = 0,
        AllOrNone = 1,
        Iceberg = 2,
        QT = 3,
        Trailing = 4,
        Funari = 5,
        Mit = 6,
        Mlm = 7,
        Plus = 8,
    }

    /// <summary>The names of the report parameters (the executions report reads them as "From" and "To").</summary>
    internal static class Strings
    {
        public const string From = "From";
        public const string To = "To";
    }

    internal static class QuotesInMemoryStorageExtensions
    {
        /// <summary>The storage's TryGet in the form the vendor calls (out instead of ref results).</summary>
        public static bool TryGet<T>(this QuotesInMemoryStorage<T> storage, Interval<DateTime> interval, out T[] result, out Interval<DateTime> missing)
            where T : TradingPlatform.BusinessLayer.MessageQuote
        {
            result = null;
            missing = default;
            return storage.TryGet(interval, ref result, ref missing);
        }
    }
}

namespace QUAREVIAVendor
{
    public sealed partial class QUAREVIAVendor
    {
        /// <summary>The WebSocket address Connect opens; null: wss://(live or demo host):443 as Connect builds it
        /// (a test points it at a server on 127.0.0.1).</summary>
        internal static string WebSocketUrl;
    }

    internal sealed partial class SymbolSearchFtpFileWrapper
    {
        /// <summary>The symbol files' updates host; its mirrors are subdomains of it.</summary>
        internal static string UpdatesHostUrl = "https://updates.mitano.example";
    }
}
