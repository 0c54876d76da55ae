/*
 * Builds GET requests against the vendor's REST host and returns each JSON body as a typed object.
 * Each endpoint method joins PolygonStrings path segments with caller values, may fill a
 * NameValueCollection of query pairs, and passes both, with the token, to ReqWithToken.
 * ReqWithToken roots the path at BASE_URL and encodes the query. ApiRequestWithToken then sends
 * the request synchronously on a fresh HttpClient and deserializes the reply with Newtonsoft.Json,
 * which honours the DataMember names on the response types. The only state shared across calls is
 * the static BASE_URL.
 */
using System;
using System.Collections.Specialized;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Net.Http.Json;
using System.Reflection.PortableExecutable;
using System.Threading;
using System.Web;
using Duende.IdentityModel.Client;
using Newtonsoft.Json;

namespace PolygonVendor.RestApi.Internal;

internal static partial class PolygonRestClient
{
    #region Helpers

    /// <summary>
    /// Read by ReqWithToken on every call, so reassigning it redirects all later requests;
    /// GetFromUri does not use it.
    /// </summary>
    internal static string BASE_URL = "https://api.polygon.io";
    public const string POLYGON_API_HOST = "api.polygon.io";
    /// <summary>
    /// Fixed query limit sent by the aggregate, crypto trade and crypto quote methods, whatever
    /// limit the caller passes.
    /// </summary>
    public const int CRYPTO_MAX_RESULTS_PER_CALL = 50000;
    /// <summary>
    /// Fixed query limit for stock trades and quotes; the caller's own limit travels under
    /// StocksLimitKey.
    /// </summary>
    public const int STOCKS_MAX_RESULTS_PER_CALL = 10000;

    const string OFFSET = "offset";

    const string LIMIT = "limit";
    const string TIMESTAMP = "timestamp";

    /// <summary>
    /// Here and in every method that forwards to ReqWithToken, req is sent as the bearer token, not
    /// used as an address.
    /// </summary>
    internal static MarketStatusResponse GetMarketStatus(string req)
        => ReqWithToken<MarketStatusResponse>(PolygonStrings.MarketStatusPath(), req);

    internal static PolygonStockExchange[] GetStockExchanges(string req)
        => ReqWithToken<PolygonStockExchange[]>(PolygonStrings.StockExchangesPath(), req);

    internal static PolygonCryptoExchange[] GetCryptoExchanges(string req)
        => ReqWithToken<PolygonCryptoExchange[]>(PolygonStrings.CryptoExchangesPath(), req);

    internal static TickersResponse GetTickers(string req,
    string ticker, string lastTicker, string cusip, string date, int limit)
    {
        // Ticker and limit are always added; a null ticker still adds its key, with an empty value
        // in the query.
        var nvc = new NameValueCollection
        {
            { PolygonStrings.TickerKey(), ticker },
            { PolygonStrings.LimitKey(), limit.ToString() }
        };

        // Optional filters are added only when non-empty, so null and "" both leave the key out.
        if (!string.IsNullOrEmpty(lastTicker))
            nvc.Add(PolygonStrings.LastTickerKey(), lastTicker);

        if (!string.IsNullOrEmpty(cusip))
            nvc.Add(PolygonStrings.CusipKey(), cusip);

        if (!string.IsNullOrEmpty(date))
            nvc.Add(PolygonStrings.DateKey(), date);

        return ReqWithToken<TickersResponse>(PolygonStrings.TickersPath(), req,
            nvc
        );
    }

    /// <summary>
    /// The ticker goes into the path unencoded, between the details prefix and suffix.
    /// </summary>
    internal static TickerDetailsResponse GetTickerDetails(string req,
    string ticker) => ReqWithToken<TickerDetailsResponse>
    (PolygonStrings.TickerDetailsPath() + ticker + PolygonStrings.TickerDetailsSuffix(), req);

    internal static AggregatesResponse GetAggregates(string req,
    string ticker, int limit, string timestampGte, string timestampLt, string cursor)
    {
        // The query limit is always CRYPTO_MAX_RESULTS_PER_CALL; the limit argument instead fills
        // the path segment after RangeSegment.
        var nvl = new NameValueCollection();
        nvl.Add(PolygonStrings.LimitKey(), CRYPTO_MAX_RESULTS_PER_CALL.ToString());

        // The path runs AggregatesPath, ticker, RangeSegment, limit, then timestampGte,
        // timestampLt and cursor, each after a separator; only the last two are URL-encoded, so a
        // cursor of "a b:c" becomes "a+b%3ac" while timestampGte is inserted as given.
        var llu = $"{PolygonStrings.AggregatesPath()}{ticker}" +
            $"{PolygonStrings.RangeSegment()}{limit}" +
            $"{PolygonStrings.PathSeparator()}{timestampGte}" +
            $"{PolygonStrings.PathSeparator()}{HttpUtility.UrlEncode(timestampLt)}" +
            $"{PolygonStrings.PathSeparator()}{HttpUtility.UrlEncode(cursor)}";
        return ReqWithToken<AggregatesResponse>(llu, req, nvl);
    }

    internal static CryptoTradesResponse GetCryptoTrades(string req,
    string ticker, string date, long limit)
    {
        // Two limits travel together: the fixed per-call maximum under LimitKey and the caller's
        // value under CryptoLimitKey.
        var nvc = new NameValueCollection
        {
            { PolygonStrings.LimitKey(), CRYPTO_MAX_RESULTS_PER_CALL.ToString() },
            { PolygonStrings.CryptoLimitKey(), limit.ToString() }
        };

        // The date is URL-encoded into the last path segment; the ticker is not.
        return ReqWithToken<CryptoTradesResponse>(PolygonStrings.CryptoTradesPath() + ticker +
            PolygonStrings.PathSeparator() + HttpUtility.UrlEncode(date), req, nvc);
    }
    internal static CryptoQuotesResponse GetCryptoQuotes(string req,
    string ticker, string date, long limit)
    {
        var nvc = new NameValueCollection
        {
            { PolygonStrings.LimitKey(), CRYPTO_MAX_RESULTS_PER_CALL.ToString() },
            { PolygonStrings.CryptoLimitKey(), limit.ToString() }
        };

        return ReqWithToken<CryptoQuotesResponse>(PolygonStrings.CryptoQuotesPath() + ticker +
            PolygonStrings.PathSeparator() + HttpUtility.UrlEncode(date), req, nvc);
    }
    internal static StockTradesResponse GetStockTrades(string req,
    string ticker, string date, string timestamp, long limit)
    {
        var nvc = new NameValueCollection
        {
            { PolygonStrings.LimitKey(), STOCKS_MAX_RESULTS_PER_CALL.ToString() },
            { PolygonStrings.StocksLimitKey(), limit.ToString() }
        };

        // The path is ticker, date and timestamp after StockTradesPath, with only the timestamp
        // URL-encoded; a null timestamp leaves an empty final segment.
        return ReqWithToken<StockTradesResponse>(PolygonStrings.StockTradesPath() +
            $"{ticker}{PolygonStrings.PathSeparator()}{date}{PolygonStrings.PathSeparator()}" +
            HttpUtility.UrlEncode(timestamp), req, nvc);
    }
    internal static StockQuotesResponse GetStockQuotes(string req,
    string ticker, string date, string timestamp, long limit)
    {
        var nvc = new NameValueCollection
        {
            { PolygonStrings.LimitKey(), STOCKS_MAX_RESULTS_PER_CALL.ToString() },
            { PolygonStrings.StocksLimitKey(), limit.ToString() }
        };

        return ReqWithToken<StockQuotesResponse>(PolygonStrings.StockQuotesPath() +
            $"{ticker}{PolygonStrings.PathSeparator()}{date}{PolygonStrings.PathSeparator()}" +
            HttpUtility.UrlEncode(timestamp), req,
                nvc);
    }
    internal static OptionContractResponse GetOptionContract(
        string req, string option) => ReqWithToken<OptionContractResponse>
    (PolygonStrings.OptionContractPath() + option, req);

    internal static OptionSnapshotResponse GetOptionSnapshot(
        string req, string option) => ReqWithToken<OptionSnapshotResponse>
    (PolygonStrings.OptionSnapshotPath() + option, req);

    internal static OptionOpenCloseResponse GetOptionOpenClose(string req,
        string option, string date) => ReqWithToken<OptionOpenCloseResponse>
    (PolygonStrings.OptionOpenClosePath() + option + PolygonStrings.PathSeparator() + date, req);

    internal static OptionDailyResponse GetOptionDaily(string req,
        string option, string date) => ReqWithToken<OptionDailyResponse>
    (PolygonStrings.OptionDailyPath() + option + PolygonStrings.PathSeparator() + date, req);

    internal static SnapshotResponse GetTickerSnapshot(string req,
        string ticker) => ReqWithToken<SnapshotResponse>
    (PolygonStrings.TickerSnapshotPath() + ticker, req);

    internal static SnapshotResponse GetCryptoSnapshot(string req,
        string pair) => ReqWithToken<SnapshotResponse>
    (PolygonStrings.CryptoSnapshotPath() + pair, req);

    internal static NewsResponse GetNews(string req,
    DateTime dtsMsecs, DateTime dteMsecs, string path, int limit)
    {
        // Both bounds are formatted with DateFormat under the invariant culture, so the query text
        // does not change with the thread's culture.
        var nvc = new NameValueCollection
        {
            { PolygonStrings.FromKey(), dtsMsecs.
                ToString(PolygonStrings.DateFormat(), CultureInfo.InvariantCulture) },

            { PolygonStrings.ToKey(), dteMsecs.
                ToString(PolygonStrings.DateFormat(), CultureInfo.InvariantCulture) },

            { PolygonStrings.LimitKey(), limit.ToString() }
        };

        // The path argument is sent as the NewsTickerKey query value, and only when non-empty.
        if (!string.IsNullOrEmpty(path))
            nvc.Add(PolygonStrings.NewsTickerKey(), path);

        return ReqWithToken<NewsResponse>(PolygonStrings.NewsPath(), req, nvc);
    }
    internal static T GetFromUri
    <T>(string req,
    string uri)
    {
        // Unlike ReqWithToken, req is parsed as an absolute address and uri is sent as the bearer
        // token; new Uri throws UriFormatException on a relative or malformed string.
        return ApiRequestWithToken<T>(new Uri(req), uri);
    }

    private static T ReqWithToken<T>(string uri,
    string req,
    NameValueCollection querystringCollection = null)
    {
        var urb = new UriBuilder(BASE_URL)
        {
            Path = uri
        };

        // A null or empty collection leaves the query unset, so the request carries only the path.
        if (querystringCollection != null && querystringCollection.Count > 0)
        {
            // Keys and values are encoded separately and joined with '&'; a key added twice
            // appears once, with its values joined by commas as the NameValueCollection indexer
            // returns them.
            urb.Query = string.Join("&", querystringCollection.AllKeys.Select(key =>
                $"{HttpUtility.UrlEncode(key)}={HttpUtility.UrlEncode(querystringCollection[key])}"));
        }

        return ApiRequestWithToken<T>(urb.Uri, req);
    }

    private static T ApiRequestWithToken
    <T>(Uri apiEp,
    string token)
    {
        // Nothing can cancel the call; only HttpClient's default timeout bounds the wait.
        var ct = CancellationToken.None;

        // A new client is created and disposed on each call, so no header or connection state
        // carries between requests.
        using var hc = new HttpClient();

        hc.SetBearerToken(token);

        // Send blocks the calling thread until the response, body included, has been read.
        var hrm = hc.Send(new HttpRequestMessage
            (HttpMethod.Get, apiEp), ct);

        if (hrm.IsSuccessStatusCode)
        {
            var str = hrm.Content.ReadAsStream(ct);

            using (var srm = new StreamReader(str))
            using (var jr = new JsonTextReader(srm))
                return new JsonSerializer().Deserialize<T>(jr);
        }
        else
        {
            // A non-success reply throws a plain Exception carrying the reason phrase, or the
            // status code's name, such as NotFound, when no phrase was sent.
            throw new Exception(hrm.ReasonPhrase ??
                hrm.StatusCode.ToString());
        }
    }

    #endregion
}
