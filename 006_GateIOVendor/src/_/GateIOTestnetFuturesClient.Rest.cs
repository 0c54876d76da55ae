/*
 * Builds REST requests against the endpoint in 낡냢 and turns their JSON responses into typed
 * results; it also maps subscription types to channel names and raises OrderUpdated from socket
 * messages. Unsigned reads go through Get or RequestTicker. Signed calls go through SignedGet,
 * SignedPost, SignedPatch and SignedDelete, which sign each request with CreateSignedClient and
 * pass a response factory to the shared reader 낿<T>. That reader reports failure through an out
 * Message string and a wrapper without Data rather than by throwing, so callers must check Message
 * before trusting Data.
 */
using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Security.Cryptography;
using System.Text;
using System.Threading;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using TradingPlatform.BusinessLayer;

namespace 냎
{
    internal partial class GateIOTestnetFuturesClient
    {
        /// <summary>
        /// Requests the contract list once for each entry in roots and stamps every contract with
        /// its root, so the merged array still records which list each came from. The first root
        /// whose request leaves a non-empty Message ends the call with an empty array, which also
        /// drops contracts already gathered from an earlier root.
        /// </summary>
        internal 낰.낰냚[] 낒(CancellationToken CancellationToken, out string Message)
        {
            Message = string.Empty;
            var roots = new[] { a.ac.냚(), a.ac.냇() };
            var contracts = new System.Collections.Generic.List<낰.낰냚>();
            foreach (var root in roots)
            {
                var rootContracts = this.Get<낰.낰냚[]>(
                    $"{this.낡냢.RestEndpoint}{a.ac.냟()}{root}{a.ac.넑()}",
                    CancellationToken,
                    out Message,
                    true,
                    0).Data;
                // This check has to come before rootContracts is used, because on failure 낿<T>
                // returns a wrapper whose Data it never assigned.
                if (!string.IsNullOrEmpty(Message))
                {
                    return new 낰.낰냚[0];
                }
                foreach (var contract in rootContracts)
                {
                    contract.Root = root;
                }
                contracts.AddRange(rootContracts);
            }
            return contracts.ToArray();
        }
        /// <summary>
        /// Fetches candles for Instrument at Period with a fixed limit of 100 in the query. If the
        /// request fails, the caller gets an empty array instead of null, and the reason is left in
        /// Message.
        /// </summary>
        internal 낰.낰낽[] 낿(낰.낰냚 Instrument, System.DateTime? Time, GateIOVendor.API.GateIOCandlePeriod Period, GateIOVendor.API.GateIOHistoryType Type, CancellationToken CancellationToken, out string Message)
        {
            var url = string.Empty;
            url = $"{this.낡냢.RestEndpoint}{a.ac.넂()}{Instrument.Name}{a.ac.냏()}{Period.GetEnumMember()}{a.ac.널()}{100}";
            if (Time is not null)
            {
                // new DateTimeOffset(DateTime) applies the local offset unless Time.Kind is Utc,
                // so the seconds depend on Kind; a Utc value one minute after the Unix epoch gives
                // 60.
                url = $"{url}{a.ac.냢()}{new DateTimeOffset((DateTime)Time).ToUnixTimeSeconds()}";
            }
            return this.Get<낰.낰낽[]>(url, CancellationToken, out Message, true, 0)?.Data ?? Array.Empty<낰.낰낽>();
        }
        /// <summary>
        /// Collects trades between StartDateTime and EndDateTime by handing the local Fetch to the
        /// paging 낿&lt;T&gt;. That method calls Fetch first with EndDateTime and then with the time
        /// of the last item on each page, and it does the range filtering.
        /// </summary>
        internal 낰.낰넑[] 낿(낰.낰냚 Instrument, DateTime StartDateTime, DateTime EndDateTime, CancellationToken CancellationToken, out string Message)
        {
            // Fetch captures this variable and overwrites it on every page, so Message reports
            // only the outcome of the last page requested.
            var message = string.Empty;
            var path = a.ac.냙();
            낰.낰넑[] Fetch(DateTime Time)
            {
                var url = new StringBuilder()
                    .Append(this.낡냢.RestEndpoint)
                    .Append(a.ac.냑())
                    .Append(path)
                    .Append(Instrument.Name);
                // A default(DateTime) cursor leaves the time filter off the URL; the paging loop
                // starts at EndDateTime, so this case arises only when the caller's end time is
                // default.
                if (Time != default)
                {
                    url.Append($"{a.ac.냢()}{Time.ToUnixSeconds()}");
                }
                return this.Get<낰.낰넑[]>(url.ToString(), CancellationToken, out message, true, 0)?.Data ?? Array.Empty<낰.낰넑>();
            }
            var trades = this.낿<낰.낰넑>(Fetch, StartDateTime, EndDateTime, CancellationToken, 100);
            Message = message;
            return trades;
        }
        /// <summary>
        /// Builds the ticker URL from the instrument name and reads it through RequestTicker rather
        /// than Get, so the status check in 낿&lt;T&gt; does not apply.
        /// </summary>
        internal 낰.낰냤 냯(낰.낰냚 Instrument)
        {
            var path = a.ac.넅();
            var url = $"{this.낡냢.RestEndpoint}{a.ac.냑()}{path}{Instrument.Name}{a.ac.나()}";
            return this.RequestTicker(url, true, 0);
        }
        private 낰.낰냤 RequestTicker(string url, bool signed = true, int attempt = 0)
        {
            // .Result blocks the calling thread until the shared httpClient completes the request;
            // no cancellation token is passed here.
            return this.ReadTicker(() => this.httpClient.GetAsync(url)?.Result);
        }
        /// <summary>
        /// The status code is never inspected, so whatever body arrives is deserialized as a
        /// ticker. Any exception, including a failed request, is logged and turned into a newly
        /// constructed ticker, so a thrown error never reaches the caller.
        /// </summary>
        private 낰.낰냤 ReadTicker(Func<HttpResponseMessage> Func)
        {
            try
            {
                using var stream = Func?.Invoke().Content.ReadAsStreamAsync().Result;
                using var streamReader = new StreamReader(stream);
                using var jsonReader = new JsonTextReader(streamReader);
                return this.serializer.Deserialize<낰.낰냤>(jsonReader);
            }
            catch (Exception exception)
            {
                TradingPlatform.BusinessLayer.Core.Instance.Loggers.Log(exception, null, TradingPlatform.BusinessLayer.LoggingLevel.Trading, a.ac.난());
                return new();
            }
        }
        /// <summary>
        /// Sends an unsigned GET through the shared httpClient. ResponseHeadersRead lets 낿&lt;T&gt;
        /// stream the body from the response instead of waiting for it to be buffered first.
        /// </summary>
        private 낰.낰넎<T> Get<T>(string url, CancellationToken cancellationToken, out string message, bool signed = true, int attempt = 0)
        {
            return this.낿<T>(() => httpClient.GetAsync(url, HttpCompletionOption.ResponseHeadersRead, cancellationToken)?.Result, cancellationToken, out message);
        }
        /// <summary>
        /// Invokes Func, then parses the body as the error type when the status is neither 200 nor
        /// 201, building Message from its Label and Message around a separator; otherwise it parses
        /// the body as T. Any exception, including one raised through .Result by a cancelled
        /// request, is logged and its text becomes Message. Every failure path returns a new()
        /// wrapper whose Data is not assigned.
        /// </summary>
        protected 낰.낰넎<T> 낿<T>(Func<HttpResponseMessage> Func,
            CancellationToken CancellationToken,
            out string Message)
        {
            try
            {
                Message = string.Empty;
                var response = Func?.Invoke();
                // The readers are opened before the status check because both branches deserialize
                // from this one stream.
                using var stream = response.Content.ReadAsStreamAsync().Result;
                using var streamReader = new StreamReader(stream);
                using var jsonReader = new JsonTextReader(streamReader);
                if (response.StatusCode != HttpStatusCode.OK && response.StatusCode != HttpStatusCode.Created)
                {
                    var error = this.serializer.Deserialize<낰.낰난>(jsonReader);
                    Message = $"{error.Label}{a.ac.낵()}{error.Message}";
                    return new();
                }
                var data = this.serializer.Deserialize<T>(jsonReader);
                return new()
                {
                    Data = data
                };
            }
            catch (Exception exception)
            {
                TradingPlatform.BusinessLayer.Core.Instance.Loggers.Log(exception, null, TradingPlatform.BusinessLayer.LoggingLevel.Trading, a.ac.난());
                Message = exception.Message;
                return new();
            }
        }
        /// <summary>
        /// Sends a signed GET with an empty body; CreateSignedClient hashes that empty string as it
        /// is. Data is returned without looking at Message, so the caller must check Message.
        /// </summary>
        internal 낰.낰냡[] 낭(CancellationToken CancellationToken, out string Message)
        {
            var prefix = a.ac.냑();
            var path = a.ac.넍();
            var query = a.ac.낫();
            return this.SignedGet<낰.낰냡[]>(
                this.낡냢.RestEndpoint,
                prefix,
                path,
                query,
                string.Empty,
                CancellationToken,
                out Message).Data;
        }
        /// <summary>
        /// Creates an order by signed POST; SignedPost serializes Request with default settings, so
        /// null properties are sent as JSON nulls.
        /// </summary>
        internal 낰.낰넏 낿(낰.낰낗 Request, CancellationToken CancellationToken, out string Message)
        {
            var prefix = a.ac.냑();
            var path = a.ac.냅();
            return this.SignedPost<낰.낰넏>(this.낡냢.RestEndpoint, prefix, path, string.Empty, Request, CancellationToken, out Message).Data;
        }
        /// <summary>
        /// Amends the order with this Id by signed PATCH; SignedPatch omits null properties, so
        /// only the fields set on Request reach the body and the signature.
        /// </summary>
        internal 낰.낰넏 낿(낰.낰납 Request, string Id, CancellationToken CancellationToken, out string Message)
        {
            var prefix = a.ac.냑();
            var path = $"{a.ac.낞()}{Id}";
            return this.SignedPatch<낰.낰넏>(this.낡냢.RestEndpoint, prefix, path, string.Empty, Request, CancellationToken, out Message).Data;
        }
        /// <summary>
        /// Cancels the order with this Id by signed DELETE; Request supplies only its Name, which
        /// goes into the query, and no body is sent.
        /// </summary>
        internal 낰.낰넏 낿(낰.낰낒 Request, string Id, CancellationToken CancellationToken, out string Message)
        {
            var prefix = a.ac.냑();
            var path = $"{a.ac.낞()}{Id}";
            var query = $"{a.ac.낮()}{Request.Name}";
            return this.SignedDelete<낰.낰넏>(this.낡냢.RestEndpoint, prefix, path, query, null, CancellationToken, out Message).Data;
        }
        /// <summary>
        /// Follows the same signed GET pattern as 낭 with its own path and query; on failure Data is
        /// whatever 낿&lt;T&gt; left unassigned, and the reason is in Message.
        /// </summary>
        internal 낰.낰낙[] 넌(CancellationToken CancellationToken, out string Message)
        {
            var prefix = a.ac.냑();
            var path = a.ac.낒낿();
            var query = a.ac.낒낒();
            var error = string.Empty;
            var response = this.SignedGet<낰.낰낙[]>(this.낡냢.RestEndpoint, prefix, path, query, string.Empty, CancellationToken, out error);
            Message = error;
            return response.Data;
        }
        /// <summary>
        /// Sends a signed GET to the same path the order POST uses, with the query from a.ac.낫();
        /// on failure Message carries the reason.
        /// </summary>
        internal 낰.낰넏[] 낿(낰.낰낒 Request, GateIOVendor.API.REST.Models.GateIOSpotOrderStatus Status, CancellationToken CancellationToken, out string Message)
        {
            var prefix = a.ac.냑();
            var path = a.ac.냅();
            var query = a.ac.낫();
            var error = string.Empty;
            var response = this.SignedGet<낰.낰넏[]>(this.낡냢.RestEndpoint, prefix, path, query, string.Empty, CancellationToken, out error);
            Message = error;
            return response.Data;
        }
        /// <summary>
        /// Reads the type, time and event fields from a socket message; if an error token is
        /// present, it logs the message and returns. For the one matched type and event, it
        /// converts the result token into an order array and raises OrderUpdated once per order;
        /// every other type or event is ignored. SelectToken yields null for a missing path, so a
        /// message lacking any of the first three fields throws on ToString or long.Parse.
        /// </summary>
        private void HandleMessage(JObject message)
        {
            var messageType = message.SelectToken(a.ac.났()).ToString();
            var time = long.Parse(message.SelectToken(a.ac.낡()).ToString());
            var eventName = message.SelectToken(a.ac.낲()).ToString();
            var error = message.SelectToken(a.ac.낕());
            if (error != null)
            {
                TradingPlatform.BusinessLayer.Core.Instance.Loggers.Log($"{a.ac.난()}{a.ac.낵()}{eventName}{a.ac.낢()}{error}{a.ac.낶()}", TradingPlatform.BusinessLayer.LoggingLevel.System);
                return;
            }
            if (messageType == a.ac.낾())
            {
                var result = message.SelectToken(a.ac.낓());
                switch (eventName)
                {
                    // A case guard is used because the value to match is a runtime string, which a
                    // constant case label cannot express.
                    case var update when update == a.ac.냌():
                        foreach (var order in result.ToObject<낰.낰넏[]>())
                        {
                            this.OrderUpdated?.Invoke(order);
                        }
                        break;
                }
            }
        }

        /// <summary>
        /// Passes contracts to contractsProvider only when the fetch neither failed nor was
        /// cancelled, so an aborted or partial load is never handed to the provider.
        /// </summary>
        private void LoadContracts(CancellationToken CancellationToken, out string Message)
        {
            Message = string.Empty;
            var contracts = this.낒(CancellationToken, out Message);
            if (CancellationToken.IsCancellationRequested || !string.IsNullOrEmpty(Message))
            {
                return;
            }
            this.contractsProvider.낿(contracts);
        }
        /// <summary>
        /// Walks pages backwards in time from EndDateTime, keeping items between StartDateTime
        /// and EndDateTime. Paging stops on cancel, an empty page, an item older than the start, or
        /// a page shorter than BarsPerRequest.
        /// </summary>
        protected T[] 낿<T>(Func<DateTime, T[]> Func,
            DateTime StartDateTime,
            DateTime EndDateTime,
            CancellationToken CancellationToken,
            int BarsPerRequest = 100)
            where T : 냎냛
        {
            // Paging runs newest-first; each call to Func receives the current cursor, starting
            // with EndDateTime.
            var cursor = EndDateTime;
            var items = new System.Collections.Generic.List<T>();
            bool hasMore = true;
            while (hasMore)
            {
                if (CancellationToken.IsCancellationRequested)
                {
                    break;
                }
                var page = Func.Invoke(cursor);
                if (page is null || page.Length == 0)
                {
                    break;
                }
                foreach (var item in page)
                {
                    // An item older than the start stops further paging, but the rest of this page
                    // is still scanned, so newer items on the same page are kept; items later than
                    // EndDateTime are skipped.
                    if (item.Time < StartDateTime)
                    {
                        hasMore = false;
                    }
                    else if (EndDateTime >= item.Time)
                    {
                        items.Add(item);
                    }
                }
                // The next cursor is the last item's time, so pages overlap only by items sharing
                // that time.
                cursor = page[page.Length - 1].Time;
                if (hasMore)
                {
                    // With BarsPerRequest 100, a full page of 100 items requests another page from
                    // the last item's time, while a page of 37 ends the loop.
                    hasMore = page.Length == BarsPerRequest;
                }
            }
            return items.ToArray();
        }
        /// <summary>
        /// Maps a subscription type to a channel name, choosing between two names by whether
        /// Instrument.InstrumentType equals its default value. Types without a case, such as Mark,
        /// leave Channel at null, so the method returns false and callers send nothing to the
        /// socket.
        /// </summary>
        protected virtual bool 낿(낰.낰냚 Instrument, GateIOVendor.API.GateIOSubscriptionType Type, out string Channel)
        {
            Channel = default;
            switch (Type)
            {
                case GateIOVendor.API.GateIOSubscriptionType.Last:
                    if (Instrument.InstrumentType == default(TradingPlatform.BusinessLayer.InstrumentType))
                    {
                        Channel = a.ac.낻();
                    }
                    else
                    {
                        Channel = a.ac.냻();
                    }
                    break;
                case GateIOVendor.API.GateIOSubscriptionType.Level2:
                    if (Instrument.InstrumentType == default(TradingPlatform.BusinessLayer.InstrumentType))
                    {
                        Channel = a.ac.냜();
                    }
                    else
                    {
                        Channel = a.ac.낔();
                    }
                    break;
                case GateIOVendor.API.GateIOSubscriptionType.Quote:
                    if (Instrument.InstrumentType == default(TradingPlatform.BusinessLayer.InstrumentType))
                    {
                        Channel = a.ac.냝();
                    }
                    else
                    {
                        Channel = a.ac.냱();
                    }
                    break;
                case GateIOVendor.API.GateIOSubscriptionType.Ticker:
                    if (Instrument.InstrumentType == default(TradingPlatform.BusinessLayer.InstrumentType))
                    {
                        Channel = a.ac.냐();
                    }
                    else
                    {
                        Channel = a.ac.냁();
                    }
                    break;
                default:
                    break;
            }
            return Channel is not null;
        }
        /// <summary>
        /// Signs prefix plus path and the raw query, then sends to baseUrl plus prefix plus path,
        /// appending the query after a separator only when it is non-empty. A new client is built
        /// per call because the timestamp and signature are stored in its default headers.
        /// </summary>
        private 낰.낰넎<T> SignedGet<T>(string baseUrl, string prefix, string path, string query, string body, CancellationToken cancellationToken, out string message)
        {
            return this.낿<T>(() =>
            {
                using (var client = this.CreateSignedClient(prefix + path, query, body, HttpMethod.Get))
                {
                    var url = $"{baseUrl}{prefix}{path}";
                    if (!string.IsNullOrEmpty(query))
                    {
                        url = $"{url}{a.ac.낭냗()}{query}";
                    }
                    return client.GetAsync(url,
                        HttpCompletionOption.ResponseHeadersRead, cancellationToken)?.Result;
                }
            }, cancellationToken, out message);
        }
        private 낰.낰넎<T> SignedPost<T>(string baseUrl, string prefix, string path, string query, object request, CancellationToken cancellationToken, out string message)
        {
            return this.낿<T>(() =>
            {
                // The body is serialized once, and this same string is both hashed for the
                // signature and sent, so the two always match; callers here pass an empty query,
                // which is signed but not added to the URL.
                string body = JsonConvert.SerializeObject(request);
                using (var client = this.CreateSignedClient(prefix + path, query, body, HttpMethod.Post))
                {
                    return client.PostAsync($"{baseUrl}{prefix}{path}", new StringContent(body, System.Text.Encoding.UTF8,
                        a.ac.낒넌()), cancellationToken)?.Result;
                }
            }, cancellationToken, out message);
        }
        private 낰.낰넎<T> SignedPatch<T>(string baseUrl, string prefix, string path, string query, object request, CancellationToken cancellationToken, out string message)
        {
            return this.낿<T>(() =>
            {
                // Null-valued properties are ignored, so unset fields stay out of the body, and
                // the signature is computed over exactly this string.
                string body = JsonConvert.SerializeObject(request, new JsonSerializerSettings
                {
                    NullValueHandling = NullValueHandling.Ignore
                });
                using (var client = this.CreateSignedClient(prefix + path, query, body, HttpMethod.Patch))
                {
                    return client.PatchAsync($"{baseUrl}{prefix}{path}", new StringContent(body, System.Text.Encoding.UTF8,
                        a.ac.낒넌()), cancellationToken)?.Result;
                }
            }, cancellationToken, out message);
        }
        private 낰.낰넎<T> SignedDelete<T>(string baseUrl, string prefix, string path, string query, object request, CancellationToken cancellationToken, out string message)
        {
            return this.낿<T>(() =>
            {
                // The body stays null, and CreateSignedClient hashes its fallback string in its
                // place; the query is appended after the separator even when it is empty.
                string body = default;
                using var client = this.CreateSignedClient(prefix + path, query, body, HttpMethod.Delete);
                return client.DeleteAsync($"{baseUrl}{prefix}{path}{a.ac.낭냗()}{query}", cancellationToken)?.Result;
            }, cancellationToken, out message);
        }
        /// <summary>
        /// Builds a one-off HttpClient whose default headers carry the media-type string, apiKey, a
        /// timestamp and the signature. The signature is an HMAC-SHA512 keyed by apiSecret over the
        /// method, path, query, SHA-512 body hash and timestamp, joined by separators. Both hashes
        /// are rendered through BitConverter.ToString, then a Replace, then lowercased. The caller
        /// owns the returned client and disposes it.
        /// </summary>
        private HttpClient CreateSignedClient(string path, string query, string body, HttpMethod method)
        {
            var client = new HttpClient();
            client.DefaultRequestHeaders.Add(a.ac.낒낭(), a.ac.낒넌());
            client.DefaultRequestHeaders.Add(a.ac.낒냶(), this.apiKey);
            // The timestamp is counted in whole Unix seconds and is both sent as a header and
            // signed, so both must come from this single value.
            var timestamp = DateTimeOffset.Now.ToUnixTimeSeconds();
            client.DefaultRequestHeaders.Add(a.ac.낒냎(), timestamp.ToString());
            using (var sha = SHA512.Create())
            {
                // A null body, as SignedDelete passes, is hashed as the fallback string instead.
                var bodyBytes = Encoding.UTF8.GetBytes(body ?? a.ac.낫());
                var bodyHash = BitConverter.ToString(sha.ComputeHash(bodyBytes)).Replace(a.ac.낒낰(), a.ac.낫()).ToLowerInvariant();
                var signaturePayload = $"{method}{a.ac.낒낣()}{path}{a.ac.낒낣()}{query}{a.ac.낒낣()}{bodyHash}{a.ac.낒낣()}{timestamp}";
                using (var hmac = new System.Security.Cryptography.HMACSHA512(System.Text.Encoding.UTF8.GetBytes(this.apiSecret)))
                {
                    var signature = hmac.ComputeHash(Encoding.UTF8.GetBytes(signaturePayload));
                    client.DefaultRequestHeaders.Add(a.ac.낒냯(), BitConverter.ToString(signature).Replace(a.ac.낒낰(), a.ac.낫()).ToLowerInvariant());
                }
            }
            return client;
        }
    }
}
