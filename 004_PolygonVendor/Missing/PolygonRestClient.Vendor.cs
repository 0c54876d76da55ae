using System.Collections.Specialized;
using System.Globalization;
using System.Web;
using PolygonVendor.Data;

namespace PolygonVendor.RestApi.Internal;

// The REST calls in the forms the vendor makes them (its own client class is not in the repository): the stock tick
// pages by a nanosecond cursor, the forex and crypto tick pages by pair and a millisecond offset, and the last forex
// quote of a pair. They go through the same request builder (ReqWithToken: base URL, bearer token, URL-encoded query).
internal static partial class PolygonRestClient
{
    /// <summary>Stock trades of a day from a nanosecond cursor on, as many as a page holds.</summary>
    internal static StockTradesResponse GetStockTrades(string req, string ticker, string date, long timestamp)
        => GetStockTrades(req, ticker, date, timestamp.ToString(CultureInfo.InvariantCulture), STOCKS_MAX_RESULTS_PER_CALL);

    /// <summary>Stock quotes of a day from a nanosecond cursor on, as many as a page holds.</summary>
    internal static StockQuotesResponse GetStockQuotes(string req, string ticker, string date, long timestamp)
        => GetStockQuotes(req, ticker, date, timestamp.ToString(CultureInfo.InvariantCulture), STOCKS_MAX_RESULTS_PER_CALL);

    /// <summary>Crypto trades of a pair (base, quote currency) on a day, from a millisecond offset on.</summary>
    internal static CryptoTradesResponse GetCryptoTrades(string req, string from, string to, string date, long offset)
        => GetCryptoTrades(req, from + PolygonStrings.PathSeparator() + to, date, offset);

    /// <summary>Forex quotes of a pair on a day, from a millisecond offset on (the crypto tick call's form).</summary>
    internal static PolygonForexTicksResponse GetForexTicks(string req, string from, string to, string date, long offset)
    {
        var nvc = new NameValueCollection
        {
            { PolygonStrings.LimitKey(), CRYPTO_MAX_RESULTS_PER_CALL.ToString() },
            { PolygonStrings.CryptoLimitKey(), offset.ToString(CultureInfo.InvariantCulture) }
        };

        return ReqWithToken<PolygonForexTicksResponse>(PolygonStrings.ForexTicksPath() + from + PolygonStrings.PathSeparator() + to +
            PolygonStrings.PathSeparator() + HttpUtility.UrlEncode(date), req, nvc);
    }

    /// <summary>The last quote of a forex pair.</summary>
    internal static CryptoQuoteLast GetLastForexQuote(string req, string from, string to)
        => ReqWithToken<CryptoQuoteLast>(PolygonStrings.LastForexQuotePath() + from + PolygonStrings.PathSeparator() + to, req);
}
