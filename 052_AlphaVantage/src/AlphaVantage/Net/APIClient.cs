/*
 * Builds Alpha Vantage query URLs from name/value pairs and sends blocking HTTP GET requests to
 * BaseUrl. Each public method only fills a NameValueCollection for one API function and passes it
 * to one of two GetResponse overloads. The generic overload deserializes the JSON body into a
 * response type. The callback overload expects a CSV body, drops its header row and hands each
 * later line to the caller's callback as it is read. Every call creates and disposes its own
 * HttpClient and blocks on .Result, so faults from the awaited tasks surface wrapped in
 * AggregateException.
 */
using System;
using System.Collections.Specialized;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Net.Http.Json;
using System.Threading;
using System.Web;

namespace AlphaVantage.Net
{
    internal static class APIClient
    {
        /// <summary>
        /// Values for the function query parameter, for the methods that take a function argument.
        /// </summary>
        public const string IntradayFunction = "FX_INTRADAY";
        public const string DailyFunction = "FX_DAILY";
        public const string WeeklyFunction = "FX_WEEKLY";
        public const string MonthlyFunction = "FX_MONTHLY";
        public const string CryptoDailyFunction = "DIGITAL_CURRENCY_DAILY";
        public const string  CryptoWeeklyFunction = "DIGITAL_CURRENCY_WEEKLY";
        public const string CryptoMonthlyFunction = "DIGITAL_CURRENCY_MONTHLY";
        public const string TsIntradayFunction = "TIME_SERIES_INTRADAY";
        public const string TsDailyFunction = "TIME_SERIES_DAILY";
        public const string TsWeeklyFunction = "TIME_SERIES_WEEKLY";
        public const string TsMonthlyFunction = "TIME_SERIES_MONTHLY";

        /// <summary>
        /// 1 minute interval.
        /// </summary>
        public const string OneMinInterval = "1min";
        /// <summary>
        /// 5 minute interval.
        /// </summary>
        public const string FiveMinInterval = "5min";
        /// <summary>
        /// 15 minute interval.
        /// </summary>
        public const string FifteenMinInterval = "15min";
        /// <summary>
        /// 30 minute interval.
        /// </summary>
        public const string ThirtyMinInterval = "30min";
        /// <summary>
        /// 60 minute interval.
        /// </summary>
        public const string SixtyMinInterval = "60min";

        /// <summary>
        /// Host name only; requests are built from BaseUrl, not from this constant.
        /// </summary>
        public const string AlphaVantageBaseUrl = "alphavantage.co";
        /// <summary>
        /// Not const, so it can be reassigned at run time; both GetResponse overloads read it again
        /// for each request URI.
        /// </summary>
        internal static string BaseUrl = "https://www.alphavantage.co/query";

        /// <summary>
        /// Query-string keys; no request built here repeats a key, so the NameValueCollection
        /// indexer never joins values.
        /// </summary>
        private const string ApiKeyParameter = "apikey";
        private const string FunctionParameter = "function";
        private const string FromCCParameter = "from_currency";
        private const string ToCCParameter = "to_currency";
        private const string SymbolParameter = "symbol";
        private const string OutputsizeParameter = "outputsize";
        private const string FromSymbolParameter = "from_symbol";
        private const string ToSymbolParameter = "to_symbol";
        private const string IntervalParameter = "interval";
        private const string DataTypeParameter = "datatype";

        /// <summary>
        /// The generic path does not throw on API errors, so the caller must check the inherited
        /// ErrorMessage and NoteMessagge as well as BestMatches.
        /// </summary>
        public static AlphaVantageIntradayResponse SearchSymbol(string keywords, string apiKey, CancellationToken cancellationToken)
        {
            return GetResponse<AlphaVantageIntradayResponse>(new NameValueCollection
            {
                { FunctionParameter, AlphaVantageResources.SymbolSearch },
                { AlphaVantageResources.Keywords, keywords },
                { ApiKeyParameter, apiKey }
            }, cancellationToken);
        }

        /// <summary>
        /// Uses the from_currency/to_currency keys, while the FX series methods below use
        /// from_symbol/to_symbol.
        /// </summary>
        public static AlphaVantageExchangeRateResponse GetExchangeRate(string apiKey, CurrencyParameter currency, CancellationToken cancellationToken)
        {
            return GetResponse<AlphaVantageExchangeRateResponse>(new NameValueCollection
            {
                { FunctionParameter, AlphaVantageResources.CurrencyExchangeRate },
                { FromCCParameter, currency.FromCurrency },
                { ToCCParameter, currency.ToCurrency },
                { ApiKeyParameter, apiKey },
            }, cancellationToken);
        }

        /// <summary>
        /// Quote is left null when the JSON body has no Global Quote member, as in an error or note
        /// reply.
        /// </summary>
        public static AlphaVantageQuoteResponse GetQuote(string apiKey, string symbol, CancellationToken cancellationToken)
        {
            return GetResponse<AlphaVantageQuoteResponse>(new NameValueCollection
            {
                { FunctionParameter, AlphaVantageResources.GlobalQuote },
                { SymbolParameter, symbol },
                { ApiKeyParameter, apiKey }
            }, cancellationToken);
        }

        /// <summary>
        /// Streams an FX series as CSV with full output size and the given interval, e.g.
        /// FX_INTRADAY with 5min; every data row reaches onDataReceived on the calling thread
        /// before this returns.
        /// </summary>
        public static void GetFX(string apiKey, string function, CurrencyParameter currency, string timeframe, Action<string> onDataReceived, CancellationToken cancellationToken)
        {
            GetResponse(new NameValueCollection
            {
                { FunctionParameter, function },
                { FromSymbolParameter, currency.FromCurrency },
                { ToSymbolParameter, currency.ToCurrency },
                { OutputsizeParameter, AlphaVantageResources.Full },
                { IntervalParameter, timeframe },
                { ApiKeyParameter, apiKey },
                { DataTypeParameter, "csv" }
            }, onDataReceived, cancellationToken);
        }

        /// <summary>
        /// Same request as GetFX but with no interval parameter.
        /// </summary>
        public static void GetHistoryFX(string apiKey, string function, CurrencyParameter currency, Action<string> onDataReceived, CancellationToken cancellationToken)
        {
            GetResponse(new NameValueCollection
            {
                { FunctionParameter, function },
                { FromSymbolParameter, currency.FromCurrency },
                { ToSymbolParameter, currency.ToCurrency },
                { OutputsizeParameter, AlphaVantageResources.Full },
                { ApiKeyParameter, apiKey },
                { DataTypeParameter, "csv" }
            }, onDataReceived, cancellationToken);
        }

        /// <summary>
        /// FromCurrency goes into symbol and ToCurrency into the market key, and no outputsize is
        /// sent.
        /// </summary>
        public static void GetCrypto(string apiKey, string function, CurrencyParameter currency, Action<string> onDataReceived, CancellationToken cancellationToken)
        {
            GetResponse(new NameValueCollection
            {
                { FunctionParameter, function },
                { SymbolParameter, currency.FromCurrency },
                { AlphaVantageResources.Market, currency.ToCurrency },
                { ApiKeyParameter, apiKey },
                { DataTypeParameter, "csv" }
            }, onDataReceived, cancellationToken);
        }

        /// <summary>
        /// Stock series request that includes interval; the overload below leaves it out.
        /// </summary>
        public static void GetHistory(string apiKey, string function, string symbol, string interval, Action<string> onDataReceived, CancellationToken cancellationToken)
        {
            GetResponse(new NameValueCollection
            {
                { FunctionParameter, function },
                { SymbolParameter, symbol },
                { OutputsizeParameter, AlphaVantageResources.Full },
                { IntervalParameter, interval },
                { ApiKeyParameter, apiKey },
                { DataTypeParameter, "csv" }
            }, onDataReceived, cancellationToken);
        }

        public static void GetHistory(string apiKey, string function, string symbol, Action<string> onDataReceived, CancellationToken cancellationToken)
        {
            GetResponse(new NameValueCollection
            {
                { FunctionParameter, function },
                { SymbolParameter, symbol },
                { OutputsizeParameter, AlphaVantageResources.Full },
                { ApiKeyParameter, apiKey },
                { DataTypeParameter, "csv" }
            }, onDataReceived, cancellationToken);
        }

        /// <summary>
        /// Streaming core: the body is read line by line while the HttpClient is still open, so
        /// onValueReceived runs synchronously inside this call.
        /// </summary>
        private static void GetResponse(NameValueCollection queryParameters, Action<string> onValueReceived, CancellationToken cancellationToken)
        {
            var builder = new UriBuilder(BaseUrl);

            // Each key and value is URL-encoded and the pairs are joined with &, e.g.
            // function=FX_DAILY&from_symbol=EUR; a null value encodes to null and yields just
            // key=.
            if (queryParameters is not null)
            {
                builder.Query = string.Join("&",
                    queryParameters.AllKeys.Select(key => HttpUtility.UrlEncode(key) + "=" +
                                                          HttpUtility.UrlEncode(queryParameters[key])));
            }

            using (var httpClient = new HttpClient())
            {
                var httpResponse = httpClient.GetAsync(builder.Uri, cancellationToken).Result;
                // A non-success status throws with the reason phrase, or with the status code name
                // such as NotFound when no phrase was sent.
                if (!httpResponse.IsSuccessStatusCode)
                {
                    string reason = httpResponse.ReasonPhrase ?? httpResponse.StatusCode.ToString();
                    throw new Exception(reason);
                }

                var content = httpResponse.Content;
                var mediaType = content.Headers.ContentType?.MediaType;

                // Only a body of type MediaTypeFufix is streamed; any other type that is not JSON
                // ends the call with no callback and no error.
                if (mediaType != AlphaVantageResources.MediaTypeFufix)
                {
                    if (mediaType != AlphaVantageResources.MediaTypeJson) return;

                    // A JSON body here is read as an error reply, since the request asked for csv:
                    // it always throws, with ErrorMessage when set and otherwise NoteMessagge.
                    var apiResponse = content.ReadFromJsonAsync<AlphaVantageAPIResponse>(cancellationToken).Result;
                    if (!string.IsNullOrEmpty(apiResponse.ErrorMessage))
                        throw new Exception(apiResponse.ErrorMessage);
                    else
                        throw new Exception(apiResponse.NoteMessagge);
                }

                using (var reader = new StreamReader(content.ReadAsStream(cancellationToken)))
                {
                    // Discards the first line, the CSV header, so the callback sees only data
                    // rows; an empty body gives no callbacks.
                    reader.ReadLine();
                    while (!reader.EndOfStream)
                    {
                        // Cancellation is checked before each row and ends the read by returning,
                        // not throwing, so rows already delivered stand.
                        if (cancellationToken.IsCancellationRequested) return;
                        string line = reader.ReadLine();
                        // A null callback still reads the whole stream.
                        onValueReceived?.Invoke(line);
                    }
                }
            }
        }

        /// <summary>
        /// Same URL and status handling as above, but with no media type check and no Note or Error
        /// Message check, so any JSON body is deserialized into T as it is.
        /// </summary>
        private static T GetResponse<T>(NameValueCollection queryParameters, CancellationToken cancellationToken)
        {
            var builder = new UriBuilder(BaseUrl);

            if (queryParameters is not null)
            {
                builder.Query = string.Join("&",
                    queryParameters.AllKeys.Select(key => HttpUtility.UrlEncode(key) + "=" +
                                                          HttpUtility.UrlEncode(queryParameters[key])));
            }

            using (var httpClient = new HttpClient())
            {
                var httpResponse = httpClient.GetAsync(builder.Uri, cancellationToken).Result;
                if (!httpResponse.IsSuccessStatusCode)
                {
                    string reason = httpResponse.ReasonPhrase ?? httpResponse.StatusCode.ToString();
                    throw new Exception(reason);
                }

                var content = httpResponse.Content;
                return content.ReadFromJsonAsync<T>(cancellationToken).Result;
            }
        }
    }
}
