/*
 * Exposes the Oanda v3 REST endpoints as synchronous static calls. Each call builds a path, plus
 * query parameters or a JSON body, and hands them to one of three private helpers. The helpers
 * resolve the path against httpClient.BaseAddress, send with HttpClient.Send and block while the
 * response is read. A non-success status becomes an Exception whose message comes from a JSON
 * error body, a fixed text for HTML, or the reason phrase. No headers are added here, so the
 * caller's HttpClient must already carry the base address and authorization.
 */
using OandaV20Vendor.OandaAPIWrapper.DataTypes;
using OandaV20Vendor.OandaAPIWrapper.DataTypes.Communications;
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Globalization;
using System.Linq;
using System.Net.Http;
using System.Net.Http.Json;
using System.Text;
using System.Text.Json;
using System.Threading;
using System.Web;

namespace OandaV20Vendor.OandaAPIWrapper
{
    internal static class Rest
    {
        #region Accounts

        /// <summary>
        /// A null or empty user adds no pair, and the non-null empty collection makes MakeRequest
        /// set an empty query.
        /// </summary>
        internal static AccountsResponce GetAccountList(HttpClient httpClient, string user, CancellationToken cancellationToken)
        {
            var queryParams = new NameValueCollection();
            if (!String.IsNullOrEmpty(user))
            {
                queryParams.Add("username", user);
            }
            return MakeRequest<AccountsResponce>
            (
                httpClient,
                HttpMethod.Get,
                $"/v3/accounts",
                queryParams,
                cancellationToken
            );
        }
        #endregion Accounts

        #region Account
        /// <summary>
        /// Passes null parameters, so MakeRequest leaves the BaseAddress query as it is. The
        /// account id goes into the path as given.
        /// </summary>
        internal static AccountDetailsResponce GetAccountDetails(HttpClient httpClient, string accountId, CancellationToken cancellationToken)
        {
            return MakeRequest<AccountDetailsResponce>
            (
                httpClient,
                HttpMethod.Get,
                $"/v3/accounts/{accountId}",
                null,
                cancellationToken
            );
        }

        /// <summary>
        /// Same request shape as GetAccountDetails, but against the summary sub-resource.
        /// </summary>
        internal static AccountSummaryResponce GetAccountSummary(HttpClient httpClient, string accountId, CancellationToken cancellationToken)
        {
            return MakeRequest<AccountSummaryResponce>
            (
                httpClient,
                HttpMethod.Get,
                $"/v3/accounts/{accountId}/summary",
                null,
                cancellationToken
            );
        }

        /// <summary>
        /// A null list sends no instruments parameter. A list is joined with commas, so EUR_USD and
        /// USD_JPY become one instruments value with a URL-encoded comma. An empty list sends an
        /// empty instruments value.
        /// </summary>
        internal static InstrumentsResponce GetAllInstruments(HttpClient httpClient, string accountId, List<string> instrumentNames, CancellationToken cancellationToken)
        {
            var queryParams = new NameValueCollection();
            if (instrumentNames != null)
                queryParams.Add("instruments", String.Join(",", instrumentNames));

            return MakeRequest<InstrumentsResponce>
            (
                httpClient,
                HttpMethod.Get,
                $"/v3/accounts/{accountId}/instruments",
                queryParams,
                cancellationToken
            );
        }

        /// <summary>
        /// Sends a PATCH whose JSON body omits null properties, so only the fields set on the
        /// request appear in it.
        /// </summary>
        internal static TransactionsResponse PatchAccountConfiguration(HttpClient httpClient, string account, AccountConfigurationRequest orderRequest, CancellationToken cancellationToken)
        {
            return MakeRequestWithBody<AccountConfigurationRequest, TransactionsResponse>
            (
                httpClient,
                HttpMethod.Patch,
                orderRequest,
                $"/v3/accounts/{account}/configuration",
                cancellationToken
            );
        }

        /// <summary>
        /// Without a transaction id the query stays empty. With one, it is sent unchanged as
        /// sinceTransactionID.
        /// </summary>
        internal static AccountChangesResponce GetAccountState(HttpClient httpClient, string accountId, string sinceTransactionID, CancellationToken cancellationToken)
        {
            var queryParams = new NameValueCollection();
            if (!String.IsNullOrEmpty(sinceTransactionID))
            {
                queryParams.Add("sinceTransactionID", sinceTransactionID);
            }
            return MakeRequest<AccountChangesResponce>
            (
                httpClient,
                HttpMethod.Get,
                $"/v3/accounts/{accountId}/changes",
                queryParams,
                cancellationToken
            );
        }
        #endregion Accounts

        #region Candlesticks

        /// <summary>
        /// price, granularity, from, to and smooth are always sent. from and to use the round-trip
        /// "o" format, which keeps the DateTime's Kind: a UTC value ends in Z, a Local one carries
        /// its offset and an Unspecified one has neither. smooth prints as "True" or "False".
        /// </summary>
        internal static CandlesResponse GetCandles(HttpClient httpClient, CandlesRequest request, CancellationToken cancellationToken)
        {
            var queryParams = new NameValueCollection
            {
                {"price", request.price},
                {"granularity", request.granularity.SerializeToJson() },
                {"from", request.from.ToString("o", CultureInfo.InvariantCulture) },
                {"to", request.to.ToString("o", CultureInfo.InvariantCulture) },
                {"smooth", request.smooth.ToString()}
            };

            // These four parameters are added only when set. includeFirst also prints as "True" or
            // "False", and dailyAlignment is formatted invariantly, so 17 is always "17".
            if (request.includeFirst.HasValue)
                queryParams.Add("includeFirst", request.includeFirst.ToString());
            if(request.dailyAlignment.HasValue)
                queryParams.Add("dailyAlignment", request.dailyAlignment.Value.ToString(CultureInfo.InvariantCulture));
            if (!String.IsNullOrEmpty(request.alignmentTimezone))
                queryParams.Add("alignmentTimezone", request.alignmentTimezone);
            if (request.weeklyAlignment.HasValue)
                queryParams.Add("weeklyAlignment", request.weeklyAlignment.SerializeToJson());
            return MakeRequest<CandlesResponse>
            (
                httpClient,
                HttpMethod.Get,
                $"/v3/instruments/{request.InstrumentId}/candles",
                queryParams,
                cancellationToken
            );
        }
        #endregion Candlesticks

        #region Orders

        /// <summary>
        /// Posts the order as JSON with null properties dropped. Any non-success status throws
        /// before the body is read as OrderCreateResponce.
        /// </summary>
        internal static OrderCreateResponce PostOrder(HttpClient httpClient, string account, PlaceOrderRequest orderRequest, CancellationToken cancellationToken)
        {
            return MakeRequestWithBody<PlaceOrderRequest, OrderCreateResponce>
            (
                httpClient,
                HttpMethod.Post,
                orderRequest,
                $"/v3/accounts/{account}/orders",
                cancellationToken
            );
        }

        /// <summary>
        /// Lists the account's orders; GetPendingOrders below reads the same response type from the
        /// pendingOrders path.
        /// </summary>
        internal static OrdersResponce GetOrders(HttpClient httpClient, string accountId, CancellationToken cancellationToken)
        {
            return MakeRequest<OrdersResponce>
            (
                httpClient,
                HttpMethod.Get,
                $"/v3/accounts/{accountId}/orders",
                null,
                cancellationToken
            );
        }

        internal static OrdersResponce GetPendingOrders(HttpClient httpClient, string accountId, CancellationToken cancellationToken)
        {
            return MakeRequest<OrdersResponce>
            (
                httpClient,
                HttpMethod.Get,
                $"/v3/accounts/{accountId}/pendingOrders",
                null,
                cancellationToken
            );
        }

        internal static SingleOrderResponce GetSingleOrder(HttpClient httpClient, string accountId, string orderId, CancellationToken cancellationToken)
        {
            return MakeRequest<SingleOrderResponce>
            (
                httpClient,
                HttpMethod.Get,
                $"/v3/accounts/{accountId}/orders/{orderId}",
                null,
                cancellationToken
            );
        }

        /// <summary>
        /// Replaces the order by PUTting a full PlaceOrderRequest to that order's path, and reads
        /// the response with the same type used for creation.
        /// </summary>
        internal static OrderCreateResponce ReplaceOrderOrder(HttpClient httpClient, string account, PlaceOrderRequest orderRequest, string orderId, CancellationToken cancellationToken)
        {
            return MakeRequestWithBody<PlaceOrderRequest, OrderCreateResponce>
            (
                httpClient,
                HttpMethod.Put,
                orderRequest,
                $"/v3/accounts/{account}/orders/{orderId}",
                cancellationToken
            );
        }

        /// <summary>
        /// Goes through MakeRequest, so this PUT carries no body, and the response is read directly
        /// as OrderOanda.
        /// </summary>
        internal static OrderOanda CancelOrder(HttpClient httpClient, string accountId, string orderId, CancellationToken cancellationToken)
        {
            return MakeRequest<OrderOanda>
            (
                httpClient,
                HttpMethod.Put,
                $@"/v3/accounts/{accountId}/orders/{orderId}/cancel",
                null,
                cancellationToken
            );
        }
        #endregion Orders

        #region Trades
        /// <summary>
        /// Lists open trades; GetSingleTrade below fetches one trade by its id.
        /// </summary>
        internal static TradesResponce GetOpenTrades(HttpClient httpClient, string accountId, CancellationToken cancellationToken)
        {
            return MakeRequest<TradesResponce>
            (
                httpClient,
                HttpMethod.Get,
                $"/v3/accounts/{accountId}/openTrades",
                null,
                cancellationToken
            );
        }

        internal static SingleTradeResponce GetSingleTrade(HttpClient httpClient, string accountId, string tradeId, CancellationToken cancellationToken)
        {
            return MakeRequest<SingleTradeResponce>
            (
                httpClient,
                HttpMethod.Get,
                $"/v3/accounts/{accountId}/trades/{tradeId}",
                null,
                cancellationToken
            );
        }

        /// <summary>
        /// Closes the trade by PUTting closeRequest to its close path, leaving null properties out
        /// of the body.
        /// </summary>
        internal static OrderCreateResponce CancelTrade(HttpClient httpClient, string accountId, string tradeId, CloseTradeRequest closeRequest, CancellationToken cancellationToken)
        {
            return MakeRequestWithBody<CloseTradeRequest, OrderCreateResponce>
            (
                httpClient,
                HttpMethod.Put,
                closeRequest,
                $"/v3/accounts/{accountId}/trades/{tradeId}/close",
                cancellationToken
            );
        }
        #endregion Trades

        #region Transactions

        /// <summary>
        /// from and to use round-trip format and pageSize uses invariant digits. Each transaction
        /// type is mapped to its EnumMember string and the results are joined with commas. A null
        /// array sends no type filter, while an empty array sends an empty type value.
        /// </summary>
        internal static TransactionsPage GetTransactionsPage(HttpClient httpClient, string accountId, DateTime from, DateTime to, int pageSize, TransactionTypeEnum[] transactionTypes, CancellationToken cancellationToken)
        {
            var queryParams = new NameValueCollection
            {
                {"to", to.ToString("o", CultureInfo.InvariantCulture)},
                {"from", from.ToString("o", CultureInfo.InvariantCulture)},
                {"pageSize", pageSize.ToString(CultureInfo.InvariantCulture)}
            };

            if (transactionTypes != null)
                queryParams.Add("type", String.Join(",", transactionTypes.Select(x => x.SerializeToJson())));

            return MakeRequest<TransactionsPage>
            (
                httpClient,
                HttpMethod.Get,
                $"/v3/accounts/{accountId}/transactions",
                queryParams,
                cancellationToken
            );
        }

        internal static SingleTransactionResponce GetSingleTransaction(HttpClient httpClient, string accountId, string transactionId, CancellationToken cancellationToken)
        {
            return MakeRequest<SingleTransactionResponce>
            (
                httpClient,
                HttpMethod.Get,
                $"/v3/accounts/{accountId}/transactions/{transactionId}",
                null,
                cancellationToken
            );
        }

        /// <summary>
        /// Takes a full URL and sends it straight to the Uri overload, bypassing BaseAddress and
        /// path building. A relative string makes new Uri throw UriFormatException.
        /// </summary>
        internal static TransactionsResponse GetTransactions(HttpClient httpClient, string transactionPage, CancellationToken cancellationToken)
        {
            return MakeRequest<TransactionsResponse>
            (
                httpClient,
                HttpMethod.Get,
                new Uri(transactionPage),
                cancellationToken
            );
        }

        #endregion Transactions

        #region Internals

        /// <summary>
        /// Setting Path replaces any path in BaseAddress, so only its scheme, host and port carry
        /// over. Null parameters keep BaseAddress's query, while any non-null collection replaces
        /// it.
        /// </summary>
        private static T MakeRequest<T>(HttpClient httpClient, HttpMethod httpMethod, string requestPath, NameValueCollection requestParams, CancellationToken cancellationToken)
        {
            var u = new UriBuilder(httpClient.BaseAddress) { Path = requestPath };
            if (requestParams != null)
            {
                // A collection made from an empty string URL-encodes names and values in ToString
                // and joins the pairs with &. For example, instruments "A,B" becomes
                // instruments=A%2cB.
                var query = HttpUtility.ParseQueryString(String.Empty);
                query.Add(requestParams);
                u.Query = query.ToString();
            }

            return MakeRequest<T>(httpClient, httpMethod, u.Uri, cancellationToken);
        }

        /// <summary>
        /// Sends synchronously with the token, then checks it again. A cancellation that arrives
        /// during the send therefore throws OperationCanceledException before the body is read.
        /// </summary>
        private static T MakeRequest<T>(HttpClient httpClient, HttpMethod httpMethod, Uri requestUri, CancellationToken cancellationToken)
        {
            var request = new HttpRequestMessage(httpMethod, requestUri);
            HttpResponseMessage response = httpClient.Send(request, cancellationToken);
            cancellationToken.ThrowIfCancellationRequested();
            // Every failure throws a plain Exception; the media type of the error body only
            // decides its message.
            if (!response.IsSuccessStatusCode)
            {
                switch (response.Content.Headers.ContentType?.MediaType)
                {
                    case "application/json":
                        {
                            // Blocks on the async read. If the JSON error body has no message,
                            // Message is null and Exception falls back to its default text.
                            var requestError = response.Content.ReadFromJsonAsync<RequestError>(cancellationToken).Result;
                            throw new Exception(requestError.Message);
                        }
                    case "text/html":
                        throw new Exception("The server is currently unavailable");
                    default:
                        // Any other or missing content type uses the reason phrase, or else the
                        // status enum name, such as NotFound.
                        throw new Exception(response.ReasonPhrase ?? response.StatusCode.ToString());
                }
            }

            // A success body of JSON null yields default(T). Because .Result blocks on the read,
            // any read or parse failure arrives wrapped in an AggregateException.
            return response.Content.ReadFromJsonAsync<T>(cancellationToken).Result;
        }

        /// <summary>
        /// Shares the error handling of the request helper above, but takes a body instead of query
        /// parameters, so the path comes with an empty query.
        /// </summary>
        private static R MakeRequestWithBody<T,R>(HttpClient httpClient, HttpMethod httpMethod, T requestParams, string requestPath, CancellationToken cancellationToken)
        {
            var u = new UriBuilder(httpClient.BaseAddress) { Path = requestPath };
            // Uses fresh serializer options with no naming policy, so property names come from the
            // request types' own attributes or their C# names. WhenWritingNull keeps unset
            // optional fields out of the body.
            var jsonRequest = JsonSerializer.Serialize(requestParams, new JsonSerializerOptions { WriteIndented = false, DefaultIgnoreCondition = System.Text.Json.Serialization.JsonIgnoreCondition.WhenWritingNull});
            var data = new HttpRequestMessage(httpMethod, u.Uri)
            {
                Content = new StringContent(jsonRequest, Encoding.UTF8, "application/json")
            };

            HttpResponseMessage response = httpClient.Send(data, cancellationToken);

            if (!response.IsSuccessStatusCode)
            {
                switch (response.Content.Headers.ContentType?.MediaType)
                {
                    case "application/json":
                        {
                            var requestError = response.Content.ReadFromJsonAsync<RequestError>(cancellationToken).Result;
                            throw new Exception(requestError.Message);
                        }
                    case "text/html":
                        throw new Exception("The server is currently unavailable");
                    default:
                        throw new Exception(response.ReasonPhrase ?? response.StatusCode.ToString());
                }
            }
            // Reads the success body with ReadFromJsonAsync's web defaults, not with the options
            // used to write the request.
            return response.Content.ReadFromJsonAsync<R>(cancellationToken).Result;
        }
        #endregion Internals
    }
}
