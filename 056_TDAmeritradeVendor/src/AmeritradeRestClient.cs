/*
 * Wraps a set of REST calls for quotes, instruments, accounts and orders behind static methods
 * that all share one base address. Read calls build a query collection and go through Request,
 * which encodes the query, attaches the bearer token, sends synchronously, throws on a failed
 * status, returns default for an empty body and otherwise parses JSON into the requested type.
 * Place and replace go through Send, which writes the order as a JSON body and, on failure, throws
 * with the message from a JSON error body when the media type matches, else with the reason
 * phrase. Each call builds and disposes its own HttpClient, and the caller passes the token every
 * time.
 */
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Linq;
using System.Net.Http;
using System.Net.Http.Json;
using System.Text.Json;
using System.Web;
using Duende.IdentityModel.Client;

namespace TDAmeritradeVendor
{
    internal static class AmeritradeRestClient
    {
        /// <summary>
        /// Static and writable, so any change redirects every later call; only its scheme, host and
        /// port survive, because each request overwrites the path.
        /// </summary>
        internal static string baseUri = a.k.넌낡();

        /// <summary>
        /// The result is keyed twice, outer and inner keys coming straight from the property names
        /// of nested JSON objects.
        /// </summary>
        internal static Dictionary<string, Dictionary<string, global::TDAmeritradeVendor.RestApi.MarketHours>> GetMarketHours(string token, DateTime date, System.Threading.CancellationToken cancellationToken)
        {
            var query = new NameValueCollection
            {
                { a.k.넌낲(), a.k.넌낕() },
                { a.k.넌낢(), date.ToString(a.k.넌낶()) }
            };

            return Request<Dictionary<string, Dictionary<string, global::TDAmeritradeVendor.RestApi.MarketHours>>>(HttpMethod.Get, a.k.넌낾(), token, query, cancellationToken);
        }

        internal static global::TDAmeritradeVendor.RestApi.AmeritradeInstrument[] SearchInstruments(string symbol, string projection, string token, System.Threading.CancellationToken cancellationToken)
        {
            var query = new NameValueCollection
            {
                { a.k.넌낓(), symbol },
                { a.k.넌낻(), projection }
            };

            // The response is one JSON object whose property names key the instruments; the keys
            // are dropped and only the values are returned, in dictionary enumeration order.
            var instruments = Request<Dictionary<string, global::TDAmeritradeVendor.RestApi.AmeritradeInstrument>>(HttpMethod.Get, a.k.넌냐(), token, query, cancellationToken);

            return instruments.Values.ToArray();
        }

        internal static global::TDAmeritradeVendor.RestApi.AmeritradeInstrument[] GetInstrument(string identifier, string token, System.Threading.CancellationToken cancellationToken)
        {
            // The identifier becomes the last path segment rather than a query value, and the
            // response is read as an array even for one identifier.
            return Request<global::TDAmeritradeVendor.RestApi.AmeritradeInstrument[]>(HttpMethod.Get, a.k.넌냝() + identifier, token, null, cancellationToken);
        }

        internal static global::TDAmeritradeVendor.RestApi.OptionChain GetOptionChain(string symbol, string token, DateTime? expirationDate, double strike, string optionType,
            System.Threading.CancellationToken cancellationToken)
        {
            var query = new NameValueCollection
            {
                { a.k.넌낓(), symbol }
            };

            // The same formatted date is sent under two different keys, so both bounds name a
            // single day.
            if (expirationDate != null)
            {
                query.Add(a.k.넌냜(), expirationDate.Value.ToString(a.k.넌낶()));
                query.Add(a.k.넌냻(), expirationDate.Value.ToString(a.k.넌낶()));
            }

            // A strike of 0 means no strike filter; invariant culture keeps the separator fixed,
            // so 12.5 is sent as "12.5" and never "12,5".
            if (strike != 0)
                query.Add(a.k.넌냁(), strike.ToString(System.Globalization.CultureInfo.InvariantCulture));
            if (!string.IsNullOrEmpty(optionType))
                query.Add(a.k.넌냱(), optionType);

            return Request<global::TDAmeritradeVendor.RestApi.OptionChain>(HttpMethod.Get, a.k.넌냠(), token, query, cancellationToken);
        }

        internal static global::TDAmeritradeVendor.RestApi.UserPrincipal GetUserPrincipal(string token, System.Threading.CancellationToken cancellationToken)
        {
            var query = new NameValueCollection
            {
                { a.k.넌낔(), a.k.넌냩() }
            };

            return Request<global::TDAmeritradeVendor.RestApi.UserPrincipal>(HttpMethod.Get, a.k.넌냗(), token, query, cancellationToken);
        }

        internal static global::TDAmeritradeVendor.RestApi.SecuritiesAccount[] GetAccounts(string token, string fields, System.Threading.CancellationToken cancellationToken)
        {
            var query = new NameValueCollection
            {
                { a.k.넌낔(), fields }
            };

            // Each array item wraps one account; Select unwraps them, so an item without that
            // property yields a null element.
            var items = Request<global::TDAmeritradeVendor.RestApi.AccountsResponceItem[]>(HttpMethod.Get, a.k.넌냿(), token, query, cancellationToken);

            return items.Select((q) => q.SecuritiesAccount).ToArray();
        }

        internal static global::TDAmeritradeVendor.RestApi.AmeritradeOrder[] GetOrders(string token, System.Threading.CancellationToken cancellationToken)
        {
            return Request<global::TDAmeritradeVendor.RestApi.AmeritradeOrder[]>(HttpMethod.Get, a.k.넌낫(), token, null, cancellationToken);
        }

        internal static void PlaceOrder(string _accountIdentifier, global::TDAmeritradeVendor.RestApi.AmeritradeOrder _order,
            string _token, System.Threading.CancellationToken _cancellationToken)
        {
            Send<global::TDAmeritradeVendor.RestApi.AmeritradeOrder>(HttpMethod.Post,
                a.k.넌넊() + _accountIdentifier + a.k.넌냃(),
                _token, _order, _cancellationToken);
        }

        /// <summary>
        /// The path is prefix, account, a second segment, then the order identifier; CancelOrder
        /// targets the same path with DELETE.
        /// </summary>
        internal static void ReplaceOrder(string _accountIdentifier, string _orderIdentifier,
            global::TDAmeritradeVendor.RestApi.AmeritradeOrder _order, string _token, System.Threading.CancellationToken _cancellationToken)
        {
            Send<global::TDAmeritradeVendor.RestApi.AmeritradeOrder>(HttpMethod.Put,
                a.k.넌넊() + _accountIdentifier + a.k.넌냒() + _orderIdentifier,
                _token, _order, _cancellationToken);
        }

        internal static void CancelOrder(string accountIdentifier, string orderIdentifier, string token,
            System.Threading.CancellationToken cancellationToken)
        {
            // The delete response is typed as string only to reuse Request; the call throws on a
            // failed status, and an empty body is not parsed as JSON.
            Request<string>(HttpMethod.Delete,
                a.k.넌넊() + accountIdentifier + a.k.넌냒() + orderIdentifier,
                token, null, cancellationToken);
        }

        internal static global::TDAmeritradeVendor.RestApi.CandleList GetPriceHistory(string symbol, string periodType, string frequencyType, int frequency,
            long startDate, long endDate, string token, System.Threading.CancellationToken cancellationToken)
        {
            var query = new NameValueCollection
            {
                { a.k.넌넇(), frequencyType },
                { a.k.넌냾(), frequency.ToString() },
                { a.k.넌낖(), startDate.ToString() },
                { a.k.넌넃(), endDate.ToString() },
                { a.k.넌냔(), periodType }
            };

            // The symbol sits between two fixed path pieces, and both time bounds go in the query
            // as plain integer text.
            return Request<global::TDAmeritradeVendor.RestApi.CandleList>(HttpMethod.Get, a.k.넌냦() + symbol + a.k.넌냳(), token, query, cancellationToken);
        }

        internal static global::TDAmeritradeVendor.RestApi.Transaction[] GetTransactions(string accountIdentifier, DateTime from, DateTime to, string token,
            System.Threading.CancellationToken cancellationToken)
        {
            // These reuse the start and end keys of GetPriceHistory but format dates with a
            // different format string.
            var query = new NameValueCollection
            {
                { a.k.넌낖(), from.ToString(a.k.냒()) },
                { a.k.넌넃(), to.ToString(a.k.냒()) }
            };

            return Request<global::TDAmeritradeVendor.RestApi.Transaction[]>(HttpMethod.Get,
                a.k.넌넊() + accountIdentifier + a.k.넌넋(),
                token, query, cancellationToken);
        }

        private static TResponse Request<TResponse>(HttpMethod method, string path, string token, NameValueCollection query,
            System.Threading.CancellationToken cancellationToken)
        {
            // Setting Path replaces any path held in baseUri rather than appending to it.
            var uriBuilder = new UriBuilder(baseUri) { Path = path };

            if (query is not null)
            {
                // ParseQueryString on an empty string returns a collection whose ToString
                // URL-encodes the pairs (a space becomes "+"); a plain NameValueCollection would
                // print only its type name.
                var queryString = HttpUtility.ParseQueryString(string.Empty);
                queryString.Add(query);
                uriBuilder.Query = queryString.ToString()!;
            }

            using var client = new HttpClient();

            client.SetBearerToken(token);

            var response = client.Send(new HttpRequestMessage(method, uriBuilder.Uri), cancellationToken);

            // A cancellation that arrives once the send is done still stops the call before the
            // body is read.
            cancellationToken.ThrowIfCancellationRequested();

            // The message falls back to the status name, for example "NotFound", when the server
            // gives no reason phrase.
            if (!response.IsSuccessStatusCode)
                throw new Exception(response.ReasonPhrase ?? response.StatusCode.ToString());

            // Both checks avoid parsing an empty body, which would fail; an unknown length is
            // null, not 0, so such bodies are still parsed.
            if (response.StatusCode == System.Net.HttpStatusCode.NoContent || response.Content.Headers.ContentLength == 0)
                return default!;

            // ReadFromJsonAsync uses web defaults, so property names match case-insensitively.
            var result = response.Content.ReadFromJsonAsync<TResponse>(cancellationToken);

            // Blocking on Result wraps any parse or read error in an AggregateException.
            return result.Result;
        }

        private static void Send<TRequest>(HttpMethod method, string path, string token, TRequest _request,
            System.Threading.CancellationToken cancellationToken)
        {
            var uriBuilder = new UriBuilder(baseUri) { Path = path };

            using var client = new HttpClient();

            client.SetBearerToken(token);

            // WhenWritingDefault leaves out nulls, zeros and false, so a member set to 0 or false
            // is never sent.
            var request = new HttpRequestMessage(method, uriBuilder.Uri)
            {
                Content =
                    JsonContent.Create(_request, options: new JsonSerializerOptions
                    {
                        DefaultIgnoreCondition = System.Text.Json.Serialization.JsonIgnoreCondition.WhenWritingDefault
                    })
            };
            var response = client.Send(request, cancellationToken);

            // The body of a successful response is not read.
            if (response.IsSuccessStatusCode)
                return;

            if (response.Content.Headers.ContentType?.MediaType == a.k.넌냍())
            {
                var error = response.Content.ReadFromJsonAsync<global::TDAmeritradeVendor.RestApi.AmeritradeWebRequestError>(cancellationToken);
                // The thrown message is the error field from the parsed error body.
                throw new Exception(error.Result.error);
            }
            throw new Exception(response.ReasonPhrase ?? response.StatusCode.ToString());
        }

    }
}
