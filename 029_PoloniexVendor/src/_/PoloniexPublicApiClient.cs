/*
 * Reads public market data over HTTP GET: ticker maps, a currency list, an order book, candles and
 * trades. Each public method returns a task from a local async function. That function awaits the
 * base-class request call with a command value and parameters, then turns the response into the
 * declared result type through a typed overload. The overridden request method builds a query
 * string from an ApiRequest, logs the URL, and sends it with a shared cancellation token. It then
 * writes either the body text or an exception message back onto that same request object.
 */
using System;
using System.Collections.Generic;
using System.Net.Http;
using System.Text;
using System.Threading.Tasks;

namespace 낷
{
    internal class PoloniexPublicApiClient : ApiClientBase
    {
        private const string PublicPath = "/public";
        private const string TickerCommand = "returnTicker";
        private const string CurrenciesCommand = "returnCurrencies";
        private const string OrderBookCommand = "returnOrderBook";
        private const string ChartDataCommand = "returnChartData";
        private const string TradeHistoryCommand = "returnTradeHistory";
        private const char PairSeparator = '_';

        public PoloniexPublicApiClient(HttpClient httpClient) : base(httpClient)
        {
        }

        public Task<Dictionary<string, PoloniexVendor.PoloniexAPI.Models.PoloniexTicker>> 낿()
        {
            return EX();

            async Task<Dictionary<string, PoloniexVendor.PoloniexAPI.Models.PoloniexTicker>> EX()
            {
                var response = await 낿<Dictionary<string, PoloniexVendor.PoloniexAPI.Models.PoloniexTicker>>(a.aw.낒납(), Array.Empty<RequestParameter>());
                // The typed dictionary passes through ProcessTickersResponse before it reaches the
                // caller.
                return PoloniexVendor.PoloniexAPI.Utilities.PoloniexAPIUtilities.ProcessTickersResponse(낿<Dictionary<string, PoloniexVendor.PoloniexAPI.Models.PoloniexTicker>>(response));
            }
        }

        public Task<Dictionary<string, PoloniexVendor.PoloniexAPI.Models.PoloniexTicker>> 낒()
        {
            return EX();

            async Task<Dictionary<string, PoloniexVendor.PoloniexAPI.Models.PoloniexTicker>> EX()
            {
                // Same flow as the parameterless ticker call, with one extra parameter added to
                // the request.
                var response = await 낿<Dictionary<string, PoloniexVendor.PoloniexAPI.Models.PoloniexTicker>>(a.aw.낒납(),
                    new RequestParameter(a.aw.냄(), a.aw.넂()));
                return PoloniexVendor.PoloniexAPI.Utilities.PoloniexAPIUtilities.ProcessTickersResponse(낿<Dictionary<string, PoloniexVendor.PoloniexAPI.Models.PoloniexTicker>>(response));
            }
        }

        public Task<List<PoloniexVendor.PoloniexAPI.Models.PoloniexCurrency>> 낭()
        {
            return EX();

            async Task<List<PoloniexVendor.PoloniexAPI.Models.PoloniexCurrency>> EX()
            {
                var response = await 낿<Dictionary<string, PoloniexVendor.PoloniexAPI.Models.PoloniexCurrency>>(a.aw.낒냬(), Array.Empty<RequestParameter>());
                var currencies = new List<PoloniexVendor.PoloniexAPI.Models.PoloniexCurrency>();
                // Each dictionary key is copied onto its value's Name, because here the name is
                // carried only as the key. An empty response gives an empty list.
                foreach (var pair in 낿<Dictionary<string, PoloniexVendor.PoloniexAPI.Models.PoloniexCurrency>>(response))
                {
                    var currency = pair.Value;
                    currency.Name = pair.Key;
                    currencies.Add(currency);
                }

                return currencies;
            }
        }

        public Task<Orderbook> 낿(string t, int x)
        {
            return EX();

            async Task<Orderbook> EX()
            {
                var response = await 낿<Orderbook>(a.aw.낒너(),
                    new RequestParameter(a.aw.냷(), t),
                    new RequestParameter(a.aw.낒난(), x));
                var orderBook = 낿<Orderbook>(response);
                // Symbol is set from the argument t, not read from the response, so the result
                // carries the name it was requested with.
                orderBook.Symbol = t;
                return orderBook;
            }
        }

        public Task<List<PoloniexCandle>> 낿(string t, int x, int y, int @as)
        {
            return EX();

            async Task<List<PoloniexCandle>> EX()
            {
                // The four arguments go out as parameters in the order given. The last two
                // parameter names are the same ones the trade request below uses for x and y.
                var response = await 낿<List<PoloniexCandle>>(a.aw.낒낷(),
                    new RequestParameter(a.aw.냷(), t),
                    new RequestParameter(a.aw.낒냂(), x),
                    new RequestParameter(a.aw.낒낤(), y),
                    new RequestParameter(a.aw.낒냭(), @as));
                return 낿<List<PoloniexCandle>>(response);
            }
        }

        public Task<List<PoloniexTrade>> 낿(string t, int x, int y)
        {
            return EX();

            async Task<List<PoloniexTrade>> EX()
            {
                var response = await 낿<List<PoloniexTrade>>(a.aw.낒냣(),
                    new RequestParameter(a.aw.냷(), t),
                    new RequestParameter(a.aw.낒낤(), x),
                    new RequestParameter(a.aw.낒냭(), y));
                return 낿<List<PoloniexTrade>>(response);
            }
        }

        protected override Task 낿(ApiRequest t)
        {
            return EX();

            async Task EX()
            {
                // The URL starts from a base value and takes the command as the first query pair.
                // Each parameter is then appended as "&name=value". For a command c and parameters
                // (p, 1) and (q, 2), this gives base?k=c&p=1&q=2, where k is the command key.
                var builder = new StringBuilder(a.aw.낒넎());
                builder.Append('?').Append(a.aw.낒냤()).Append('=').Append(t.냫냟);
                for (var i = 0; i < t.냫넑.Count; i++)
                {
                    var parameter = t.냫넑[i];
                    builder.Append('&');
                    builder.Append(parameter.냫낲).Append('=').Append(parameter.Value);
                }

                var url = builder.ToString();
                var request = new HttpRequestMessage(HttpMethod.Get, url);
                PoloniexVendor.PoloniexAPI.Utilities.PoloniexAPIUtilities.LogMessage(a.aw.낒냡(), DateTime.UtcNow, url);
                try
                {
                    // Sending uses the shared connection token, so cancelling it ends the request
                    // and control lands in the catch below.
                    var response = await 냫냞.SendAsync(request, PoloniexExtensions.ConnectionCancellationToken);
                    // The result goes back through t.냫낵 rather than through a return value.
                    t.냫낵 = await response.Content.ReadAsStringAsync();
                }
                catch (Exception ex)
                {
                    // Any failure, including cancellation, is recorded as text in the same field,
                    // using the inner exception's message when there is one.
                    t.냫낵 = ex.InnerException != null ? ex.InnerException.Message : ex.Message;
                }
            }
        }
    }
}
