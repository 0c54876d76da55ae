// The Bitfinex API library's public REST clients (v1 symbol details; v2 configs, tickers, derivative statuses, trades,
// candles), absent from the repository: written from BitfinexMarketDataVendor's calls and the exchange's public REST
// documentation (array-form v2 answers, newest first with sort=-1).
using System.Globalization;
using Bitfinex.API.Abstractions;
using Bitfinex.API.Models;
using Bitfinex.API.Models.Requests;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace Bitfinex.API
{
    public abstract class BitfinexRestClient
    {
        private readonly HttpClient httpClient;

        protected BitfinexRestClient(HttpClient httpClient) => this.httpClient = httpClient;

        protected JToken Get(string path, CancellationToken cancellation)
        {
            using var request = new HttpRequestMessage(HttpMethod.Get, path);
            using var response = httpClient.Send(request, cancellation);
            var text = response.Content.ReadAsStringAsync(cancellation).GetAwaiter().GetResult();
            JToken body = null;
            try
            {
                body = string.IsNullOrWhiteSpace(text) ? null : JToken.Parse(text);
            }
            catch (JsonReaderException) when (!response.IsSuccessStatusCode)
            {
            }

            // v2 errors: ["error", code, text]; v1 errors: {"message": text}
            var isError = body is JArray { Count: >= 3 } array && array[0].Type == JTokenType.String && (string)array[0] == "error";
            if (!response.IsSuccessStatusCode || isError)
            {
                var code = isError ? (int)body[1] : (int)response.StatusCode;
                var message = isError ? (string)body[2] : (body as JObject)?["message"]?.ToString() ?? $"{(int)response.StatusCode} {response.ReasonPhrase}";
                if ((int)response.StatusCode == 429 || message.Contains("ratelimit", StringComparison.OrdinalIgnoreCase))
                    throw new BitfinexRateLimitException(code, message);
                throw new BitfinexApiException(code, message);
            }

            return body;
        }

        protected static string Query(params (string Name, object Value)[] parameters)
            => string.Join("&", parameters.Where(p => p.Value != null)
                .Select(p => p.Name + "=" + Uri.EscapeDataString(Convert.ToString(p.Value, CultureInfo.InvariantCulture))));

        protected static decimal Dec(JToken token) => token == null || token.Type == JTokenType.Null ? 0 : token.Value<decimal>();

        protected static double? Num(JToken token) => token == null || token.Type == JTokenType.Null ? null : token.Value<double>();

        protected static DateTime Time(JToken token)
            => token == null || token.Type == JTokenType.Null ? default : DateTimeOffset.FromUnixTimeMilliseconds(token.Value<long>()).UtcDateTime;
    }

    public class RestApiV1 : BitfinexRestClient
    {
        public RestApiV1(HttpClient httpClient) : base(httpClient)
        {
        }

        public BitfinexSymbolDetails[] GetSymbolDetails(CancellationToken cancellation)
            => Get("v1/symbols_details", cancellation).Select(x => new BitfinexSymbolDetails
            {
                Pair = ((string)x["pair"]).ToUpperInvariant(),
                PricePrecision = (int)x["price_precision"],
                InitialMargin = double.Parse((string)x["initial_margin"], CultureInfo.InvariantCulture),
                MinimumMargin = double.Parse((string)x["minimum_margin"], CultureInfo.InvariantCulture),
                MaximumOrderSize = double.Parse((string)x["maximum_order_size"], CultureInfo.InvariantCulture),
                MinimumOrderSize = double.Parse((string)x["minimum_order_size"], CultureInfo.InvariantCulture),
                Expiration = (string)x["expiration"],
                AllowMargin = (bool)x["margin"]
            }).ToArray();
    }

    public class PublicRestApiV2 : BitfinexRestClient
    {
        private const int MAX_ITEMS = 10000;

        public PublicRestApiV2(HttpClient httpClient) : base(httpClient)
        {
        }

        /// <summary>
        /// A public config (v2 conf). A full key ("pub:list:pair:futures") is asked as it is, a short one ("label") as
        /// the currency map of that name. The answer holds one element per key asked. The exchange's config endpoint
        /// takes no merge or completeness flags, so isMerged and incomplete are not sent.
        /// </summary>
        public T GetConfigs<T>(bool isMerged, bool incomplete, string configType, CancellationToken cancellation)
        {
            var key = configType.Contains(':') ? configType : "pub:map:currency:" + configType;
            return Get("v2/conf/" + key, cancellation).ToObject<T>();
        }

        public BitfinexTicker[] GetTickers(CancellationToken cancellation)
            => Get("v2/tickers?symbols=ALL", cancellation)
                .Where(x => ((string)x[0]).StartsWith('t'))
                .Select(x => new BitfinexTicker
                {
                    Pair = (string)x[0],
                    Bid = Dec(x[1]),
                    BidSize = Dec(x[2]),
                    Ask = Dec(x[3]),
                    AskSize = Dec(x[4]),
                    DailyChange = Dec(x[5]),
                    DailyChangePercent = Dec(x[6]),
                    LastPrice = Dec(x[7]),
                    Volume = Dec(x[8]),
                    High = Dec(x[9]),
                    Low = Dec(x[10])
                }).ToArray();

        public BitfinexDerivativeStatus[] GetDerivativesStatus(CancellationToken cancellation)
            => Get("v2/status/deriv?keys=ALL", cancellation).Select(x => ParseStatus((string)x[0], x, 1)).ToArray();

        /// <summary>A derivative's status history, newest first.</summary>
        public BitfinexDerivativeStatus[] GetDerivativesStatusHistory(string symbol, BitfinexDerivativeStatusHistoryRequest request,
            CancellationToken cancellation)
            => Get($"v2/status/deriv/{symbol}/hist?" + Query(("start", request.Start), ("end", request.End), ("limit", request.Limit), ("sort", -1)),
                cancellation).Select(x => ParseStatus(symbol, x, 0)).ToArray();

        /// <summary>The pair's trades between start and end (Unix ms, both included), newest first.</summary>
        public BitfinexTrade[] GetTrades(string symbol, long start, long end, CancellationToken cancellation)
            => Get($"v2/trades/{symbol}/hist?" + Query(("start", start), ("end", end), ("limit", MAX_ITEMS), ("sort", -1)), cancellation)
                .Select(x => new BitfinexTrade
                {
                    Pair = symbol,
                    Id = (long)x[0],
                    Timestamp = (long)x[1],
                    Amount = Dec(x[2]),
                    Price = Dec(x[3])
                }).ToArray();

        /// <summary>The pair's candles of a time frame starting between start and end (Unix ms), newest first.</summary>
        public BitfinexCandle[] GetCandles(string symbol, string timeFrame, long start, long end, CancellationToken cancellation)
            => Get($"v2/candles/trade:{timeFrame}:{symbol}/hist?" + Query(("start", start), ("end", end), ("limit", MAX_ITEMS), ("sort", -1)),
                    cancellation)
                .Select(x => new BitfinexCandle
                {
                    Timestamp = (long)x[0],
                    Open = Dec(x[1]),
                    Close = Dec(x[2]),
                    High = Dec(x[3]),
                    Low = Dec(x[4]),
                    Volume = Dec(x[5])
                }).ToArray();

        // status fields after the key: MTS, -, DERIV_PRICE, SPOT_PRICE, -, INSURANCE_FUND_BALANCE, -,
        // NEXT_FUNDING_EVT_MTS, NEXT_FUNDING_ACCRUED, NEXT_FUNDING_STEP, -, CURRENT_FUNDING, -, -, MARK_PRICE, -, -,
        // OPEN_INTEREST, -, -, -, CLAMP_MIN, CLAMP_MAX
        private static BitfinexDerivativeStatus ParseStatus(string symbol, JToken row, int o)
        {
            var x = (JArray)row;
            JToken F(int i) => i < x.Count ? x[i] : null;
            return new BitfinexDerivativeStatus
            {
                Symbol = symbol,
                Timestamp = Time(F(o)),
                DerivPrice = Num(F(o + 2)),
                SpotPrice = Num(F(o + 3)),
                InsuranceFundBalance = Num(F(o + 5)),
                NextFundingTimestamp = Time(F(o + 7)),
                NextFundingAccrued = Num(F(o + 8)),
                NextFundingStep = Num(F(o + 9)),
                CurrentFunding = Num(F(o + 11)),
                MarkPrice = Num(F(o + 14)),
                OpenInterest = Num(F(o + 17)),
                ClampMin = Num(F(o + 21)),
                ClampMax = Num(F(o + 22))
            };
        }
    }
}
