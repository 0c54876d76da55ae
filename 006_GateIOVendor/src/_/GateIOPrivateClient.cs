/*
 * Signs and sends REST requests to the exchange's spot and futures endpoints, pages backward
 * through order and trade history, and turns private websocket messages into typed events. Every
 * REST call goes through one of the Send helpers, which builds a fresh HttpClient with
 * CreateClient, signs the request, and hands a send delegate to the inherited 낿<T>; the caller
 * takes the Data of the 낰넎<T> that comes back. The history methods build a query per page inside a
 * lambda, and LoadHistory drives it with a cursor that moves back in time. After the inherited
 * connect succeeds, SubscribeChannels sends signed subscribe requests. OnMessage, handed to the
 * sockets by three overrides, routes each message by socket type and channel to the matching
 * event, once per item. The key, secret and userId are fixed at construction and read by the
 * signing and subscribe code.
 */
using System;
using System.Collections.Generic;
using System.Net.Http;
using System.Security.Cryptography;
using System.Text;
using System.Threading;
using GateIOVendor.API.REST.Models;
using GateIOVendor.API.Websocket;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using TradingPlatform.BusinessLayer;

namespace 낰
{
    /// <summary>
    /// Credentials and the user id are fixed for the client's lifetime, and the settings object
    /// goes straight to the base class.
    /// </summary>
    class GateIOPrivateClient : global::냎.냎냽
    {
        #region 라이브러리 초기화

        /// <summary>
        /// Sent in clear as a header on every REST request and inside every subscribe auth object.
        /// </summary>
        private readonly string apiKey;
        /// <summary>
        /// Used only as the HMAC-SHA512 key, both in CreateClient and in Subscribe; it is never
        /// placed in a header or body itself.
        /// </summary>
        private readonly string apiSecret;
        /// <summary>
        /// Placed first in the payload of every futures channel subscription.
        /// </summary>
        private readonly string userId;

        private readonly JsonSerializer serializer;

        /// <summary>
        /// Private backing delegates for the public events below. Handlers raise them with
        /// ?.Invoke, so a message that arrives while no handler is attached is dropped without
        /// error.
        /// </summary>
        private event Action<global::냎.냎넍> spotOrderReceived;
        private event Action<global::냎.냎나> spotBalanceReceived;
        private event Action<낰냧> spotTradeReceived;
        private event Action<낰냇> futuresOrderReceived;
        private event Action<global::냎.냎널> futuresBalanceReceived;
        private event Action<낰냸> futuresTradeReceived;
        private event Action<global::냎.냎냑> futuresPositionReceived;
        private event Action<global::냎.냎냏> futuresAutoOrderReceived;

        public event Action<global::냎.냎넍> SpotOrderReceived
        {
            add => spotOrderReceived += value;
            remove => spotOrderReceived -= value;
        }

        public event Action<global::냎.냎나> SpotBalanceReceived
        {
            add => spotBalanceReceived += value;
            remove => spotBalanceReceived -= value;
        }

        public event Action<낰냧> SpotTradeReceived
        {
            add => spotTradeReceived += value;
            remove => spotTradeReceived -= value;
        }

        public event Action<낰냇> FuturesOrderReceived
        {
            add => futuresOrderReceived += value;
            remove => futuresOrderReceived -= value;
        }

        public event Action<global::냎.냎널> FuturesBalanceReceived
        {
            add => futuresBalanceReceived += value;
            remove => futuresBalanceReceived -= value;
        }

        public event Action<낰냸> FuturesTradeReceived
        {
            add => futuresTradeReceived += value;
            remove => futuresTradeReceived -= value;
        }

        public event Action<global::냎.냎냑> FuturesPositionReceived
        {
            add => futuresPositionReceived += value;
            remove => futuresPositionReceived -= value;
        }

        public event Action<global::냎.냎냏> FuturesAutoOrderReceived
        {
            add => futuresAutoOrderReceived += value;
            remove => futuresAutoOrderReceived -= value;
        }

        /// <summary>
        /// Stores the credentials only; no network work happens until the connect override runs.
        /// </summary>
        public GateIOPrivateClient(string apiKey, string apiSecret, string userId, global::냎.냎냷 settings)
            : base(settings)
        {
            this.apiKey = apiKey;
            this.apiSecret = apiSecret;
            this.userId = userId;

            serializer = new JsonSerializer();
        }

        #endregion
        #region 라이브러리 연결/종료

        /// <summary>
        /// Channels are subscribed only when the base connect succeeds. On failure nothing is
        /// subscribed, and the error text set by the base is passed through.
        /// </summary>
        internal override bool 낿(CancellationToken cancellation, out string error)
        {
            if (base.낿(cancellation, out error))
            {
                SubscribeChannels();
                return true;
            }

            return false;
        }

        /// <summary>
        /// OnMessage is passed to each socket's 낒 before the base disconnect runs, which mirrors
        /// the 낿 calls made in the three overrides near the end of the class.
        /// </summary>
        internal override void 낿()
        {
            foreach (var socket in 낡넀.Values)
                socket.낒(OnMessage);

            base.낿();
        }

        #endregion
        #region 일반 API

        /// <summary>
        /// When spot is disabled, this returns an empty array with an empty error and makes no
        /// request, so callers get a non-null result in that case.
        /// </summary>
        internal 낰냡[] 낒(CancellationToken cancellation, out string error)
        {
            if (낡냈.낲냡.UseSpot)
                return SendGet<낰냡[]>(낡냈.RestEndpoint, a.ac.냑(), a.ac.낒낥(), a.ac.낫(), string.Empty, cancellation, out error).Data;
            error = string.Empty;
            return new 낰냡[0];
        }

        /// <summary>
        /// The settle list holds zero, one or two entries depending on the two futures flags, and
        /// one GET is made per entry. The per-request error is discarded and null results are
        /// skipped, so a failed settle simply has no entry in the returned array.
        /// </summary>
        internal 낰냭[] 낿(CancellationToken cancellation)
        {
            List<낰냭> results = new List<낰냭>();
            List<string> settles = new List<string>();

            if (낡냈.낲냡.UseUSDTFutures)
                settles.Add(a.ac.냚());
            if (낡냈.낲냡.UseBTCFutures)
                settles.Add(a.ac.냇());

            foreach (var settle in settles)
            {
                var result = SendGet<낰냭>(낡냈.RestEndpoint, a.ac.냑(), string.Concat(a.ac.냗(), settle, a.ac.낒낼()), a.ac.낫(), string.Empty, cancellation, out var error).Data;
                if (result != null)
                    results.Add(result);
            }

            return results.ToArray();
        }

        #endregion
        #region 시세 API

        /// <summary>
        /// The settle is lowercased before it goes into the path, so "USDT" and "usdt" give the
        /// same request.
        /// </summary>
        internal global::냎.냎냑[] 낿(string settle, CancellationToken cancellation, out string error)
        {
            return SendGet<global::냎.냎냑[]>(낡냈.RestEndpoint, a.ac.냑(), string.Concat(a.ac.냗(), settle.ToLower(), a.ac.낒냥()), a.ac.낒냽(), string.Empty, cancellation, out error).Data;
        }

        #endregion
        #region 계정 API

        /// <summary>
        /// Posts the request object as the JSON body; SendPost serializes it, and that same string
        /// is both signed and sent.
        /// </summary>
        internal 낰넏 낿(낰낗 request, CancellationToken cancellation, out string error)
        {
            return SendPost<낰넏>(낡냈.RestEndpoint, a.ac.냑(), a.ac.냅(), string.Empty, request, cancellation, out error).Data;
        }

        internal 낰냼 낿(낰냕 request, CancellationToken cancellation, out string error)
        {
            return SendPost<낰냼>(낡냈.RestEndpoint, a.ac.냑(), a.ac.낒낝(), string.Empty, request, cancellation, out error).Data;
        }

        /// <summary>
        /// The settle goes into the path as given here, with no lowercasing, unlike the read
        /// methods.
        /// </summary>
        internal 낰냇 낿(낰너 request, string settle, CancellationToken cancellation, out string error)
        {
            return SendPost<낰냇>(낡냈.RestEndpoint, a.ac.냑(), string.Concat(a.ac.냗(), settle, a.ac.낒낹()), string.Empty, request, cancellation, out error).Data;
        }

        /// <summary>
        /// Price and amount are changed by two separate PATCH calls to the same order path, price
        /// first. If the price call sets an error, the method returns at once and the amount is not
        /// sent. The result comes from the last call made. With both values null, no request is
        /// made, and the method returns null with a null error. For example, price 10 and amount
        /// null makes one call that carries only the price.
        /// </summary>
        internal 낰넏 낿(string symbolName, string orderId, double? price, double? amount, CancellationToken cancellation, out string error)
        {
            낰넏 result = null;
            error = null;

            if (price.HasValue)
            {
                var priceRequest = new 낰납 { SymbolName = symbolName, Price = price.Value };
                result = SendPatch<낰넏>(낡냈.RestEndpoint, a.ac.냑(), string.Concat(a.ac.낞(), orderId), string.Empty, priceRequest, cancellation, out error).Data;

                if (!string.IsNullOrEmpty(error))
                    return result;
            }

            if (amount.HasValue)
            {
                var amountRequest = new 낰납 { SymbolName = symbolName, Amount = amount.Value };
                result = SendPatch<낰넏>(낡냈.RestEndpoint, a.ac.냑(), string.Concat(a.ac.낞(), orderId), string.Empty, amountRequest, cancellation, out error).Data;
            }

            return result;
        }

        /// <summary>
        /// PUT body is serialized with nulls ignored, so only the fields set on the request reach
        /// the server.
        /// </summary>
        internal 낰냇 낿(낰냬 request, string orderId, string settle, CancellationToken cancellation, out string error)
        {
            return SendPut<낰냇>(낡냈.RestEndpoint, a.ac.냑(), string.Concat(a.ac.냗(), settle, a.ac.낒내(), orderId), string.Empty, request, cancellation, out error).Data;
        }

        /// <summary>
        /// The symbol name goes into the query string rather than the path; the order id is
        /// appended to the path.
        /// </summary>
        internal 낰넏 낿(낰낒 symbol, string orderId, CancellationToken cancellation, out string error)
        {
            return SendDelete<낰넏>(낡냈.RestEndpoint, a.ac.냑(), string.Concat(a.ac.낞(), orderId), string.Concat(a.ac.낮(), symbol.Name), null, cancellation, out error).Data;
        }

        internal 낰냇 낿(string orderId, string settle, CancellationToken cancellation, out string error)
        {
            return SendDelete<낰냇>(낡냈.RestEndpoint, a.ac.냑(), string.Concat(a.ac.냗(), settle, a.ac.낒내(), orderId), string.Empty, null, cancellation, out error).Data;
        }

        /// <summary>
        /// Closes a position with a reduce-only IOC order at price 0. The size is the negated
        /// quantity for a buy and the positive quantity for a sell, truncated by the int cast:
        /// quantity 3.7 with Side.Buy gives size -3. The symbol must be a 낰냚, because its Root
        /// supplies the settle part of the path, and the cast throws otherwise.
        /// </summary>
        internal global::냎.냎냑 낿(낰낒 symbol, double quantity, Side side, CancellationToken cancellation, out string error)
        {
            var request = new 낰너(symbol.Name)
            {
                Size = side == Side.Buy ? -(int)quantity : (int)quantity,
                Price = 0,
                TIF = GateIOOrderTimeInForce.ioc,
                IsReduceOnly = true
            };

            var root = ((낰냚)symbol).Root;
            return SendPost<global::냎.냎냑>(낡냈.RestEndpoint, a.ac.냑(), string.Concat(a.ac.냗(), root, a.ac.낒낹()), string.Empty, request, cancellation, out error).Data;
        }

        /// <summary>
        /// Same guard as the spot call above, but this one reports a null error instead of an empty
        /// one when spot is disabled.
        /// </summary>
        internal 낰낙[] 낭(CancellationToken cancellation, out string error)
        {
            if (낡냈.낲냡.UseSpot)
                return SendGet<낰낙[]>(낡냈.RestEndpoint, a.ac.냑(), a.ac.낒낯(), a.ac.낫(), string.Empty, cancellation, out error).Data;
            error = null;
            return new 낰낙[0];
        }

        internal 낰냇[] 낒(string settle, CancellationToken cancellation, out string error)
        {
            string requestError = string.Empty;

            // The out value goes into a local first and is then copied to the caller's error, so
            // error is set even when Data is null.
            var orders = SendGet<낰냇[]>(낡냈.RestEndpoint, a.ac.냑(), string.Concat(a.ac.냗(), settle.ToLower(), a.ac.낒낹()), a.ac.낒낒(), string.Empty, cancellation, out requestError).Data;
            error = requestError;

            return orders;
        }

        #endregion
        #region 내역 API

        /// <summary>
        /// Each page re-runs this lambda with a new before value. The query is an optional symbol
        /// part, then a fixed part, then from and before as Unix seconds. DateTimeOffset(DateTime)
        /// takes Utc kind as UTC and any other kind as local time. requestError is captured by the
        /// closure, so the returned error is the one from the last page requested.
        /// </summary>
        internal 낰넏[] 낿(DateTime from, DateTime to, CancellationToken cancellation, out string error, 낰낒 symbol = null)
        {
            var requestError = string.Empty;
            var orders = LoadHistory<낰넏>(before =>
            {
                var query = new StringBuilder();
                if (symbol != null)
                    query.Append(string.Concat(a.ac.낮(), symbol.Name, a.ac.낭넊()));

                query.Append(a.ac.낭냃());
                query.Append(string.Concat(a.ac.낭냒(), new DateTimeOffset(from).ToUnixTimeSeconds(), a.ac.낭넊()));
                query.Append(string.Concat(a.ac.낭넇(), new DateTimeOffset(before).ToUnixTimeSeconds()));

                return SendGet<낰넏[]>(낡냈.RestEndpoint, a.ac.냑(), a.ac.냅(), query.ToString(), string.Empty, cancellation, out requestError).Data;
            },
            from, to);

            error = requestError;
            return orders;
        }

        /// <summary>
        /// Same paging scheme as the spot order history, but the symbol uses a different query key,
        /// and the settle is lowercased into the path.
        /// </summary>
        internal 낰냇[] 낿(string settle, DateTime from, DateTime to, CancellationToken cancellation, out string error, 낰낒 symbol = null)
        {
            var requestError = string.Empty;
            var orders = LoadHistory<낰냇>(before =>
            {
                var query = new StringBuilder();
                if (symbol != null)
                    query.Append(string.Concat(a.ac.낭냾(), symbol.Name, a.ac.낭넊()));

                query.Append(a.ac.낭낖());
                query.Append(string.Concat(a.ac.낭냒(), new DateTimeOffset(from).ToUnixTimeSeconds(), a.ac.낭넊()));
                query.Append(string.Concat(a.ac.낭넇(), new DateTimeOffset(before).ToUnixTimeSeconds()));

                return SendGet<낰냇[]>(낡냈.RestEndpoint, a.ac.냑(), string.Concat(a.ac.냗(), settle.ToLower(), a.ac.낭넃()), query.ToString(), string.Empty, cancellation, out requestError).Data;
            },
            from, to);

            error = requestError;
            return orders;
        }

        /// <summary>
        /// Takes no symbol filter; the query is the fixed part plus the from and before bounds.
        /// </summary>
        internal 낰냧[] 낿(DateTime from, DateTime to, CancellationToken cancellation, out string error)
        {
            var requestError = string.Empty;
            var trades = LoadHistory<낰냧>(before =>
            {
                var query = new StringBuilder();
                query.Append(a.ac.낭낖());
                query.Append(string.Concat(a.ac.낭냒(), new DateTimeOffset(from).ToUnixTimeSeconds(), a.ac.낭넊()));
                query.Append(string.Concat(a.ac.낭넇(), new DateTimeOffset(before).ToUnixTimeSeconds()));

                return SendGet<낰냧[]>(낡냈.RestEndpoint, a.ac.냑(), a.ac.낭냔(), query.ToString(), string.Empty, cancellation, out requestError).Data;
            },
            from, to);

            error = requestError;
            return trades;
        }

        /// <summary>
        /// Futures counterpart of the spot trade history, with the lowercased settle in the path.
        /// </summary>
        internal 낰냸[] 낿(string settle, DateTime from, DateTime to, CancellationToken cancellation, out string error)
        {
            var requestError = string.Empty;
            var trades = LoadHistory<낰냸>(before =>
            {
                var query = new StringBuilder();
                query.Append(a.ac.낭낖());
                query.Append(string.Concat(a.ac.낭냒(), new DateTimeOffset(from).ToUnixTimeSeconds(), a.ac.낭넊()));
                query.Append(string.Concat(a.ac.낭넇(), new DateTimeOffset(before).ToUnixTimeSeconds()));

                return SendGet<낰냸[]>(낡냈.RestEndpoint, a.ac.냑(), string.Concat(a.ac.냗(), settle.ToLower(), a.ac.낭냦()), query.ToString(), string.Empty, cancellation, out requestError).Data;
            },
            from, to);

            error = requestError;
            return trades;
        }

        /// <summary>
        /// Runs a full LoadHistory pass for each enabled settle and joins the results in settle
        /// order. requestError is shared by every page of every settle, so the error returned is
        /// the one from the very last request.
        /// </summary>
        internal 낰냵[] 낒(DateTime from, DateTime to, CancellationToken cancellation, out string error)
        {
            var requestError = string.Empty;
            var settles = new List<string>();

            if (낡냈.낲냡.UseUSDTFutures)
                settles.Add(a.ac.냚());
            if (낡냈.낲냡.UseBTCFutures)
                settles.Add(a.ac.냇());

            var results = new List<낰냵>();
            foreach (var settle in settles)
            {
                var items = LoadHistory<낰냵>(before =>
                {
                    var query = new StringBuilder();
                    query.Append(a.ac.낭낖());
                    query.Append(string.Concat(a.ac.낭냒(), new DateTimeOffset(from).ToUnixTimeSeconds(), a.ac.낭넊()));
                    query.Append(string.Concat(a.ac.낭넇(), new DateTimeOffset(before).ToUnixTimeSeconds()));

                    return SendGet<낰냵[]>(낡냈.RestEndpoint, a.ac.냑(), string.Concat(a.ac.냗(), settle, a.ac.낭냳()), query.ToString(), string.Empty, cancellation, out requestError).Data;
                },
                from, to);

                // LoadHistory always returns an array, never null, so AddRange is safe even for a
                // settle that had no data.
                results.AddRange(items);
            }

            error = requestError;
            return results.ToArray();
        }

        #endregion
        #region 웹소켓 API

        /// <summary>
        /// Each socket key is checked with TryGetValue, so a socket that is not present is skipped
        /// without subscribing anything.
        /// </summary>
        private void SubscribeChannels()
        {
            // The spot channels pass no payload, so Subscribe fills in its default single-entry
            // payload.
            if (낡넀.TryGetValue(a.ac.넁(), out var socket))
                foreach (var channel in new[] { a.ac.냌(), a.ac.낒낪(), a.ac.낒낱() })
                    Subscribe(channel, socket);

            if (낡넀.TryGetValue(a.ac.넏(), out socket))
            {
                // Futures channels are scoped to userId. The balance channel gets only userId, and
                // the others also add a.ac.냲(). a.ac.낒냊() updates are raised through
                // FuturesAutoOrderReceived.
                Subscribe(a.ac.낒냓(), socket, new string[] { userId, a.ac.냲() });
                Subscribe(a.ac.낒냷(), socket, new string[] { userId });
                Subscribe(a.ac.낒냌(), socket, new string[] { userId, a.ac.냲() });
                Subscribe(a.ac.낒냊(), socket, new string[] { userId, a.ac.냲() });
                Subscribe(a.ac.낒냛(), socket, new string[] { userId, a.ac.냲() });
            }

            // The second futures socket gets the same five subscriptions, with the same payloads,
            // as the first.
            if (낡넀.TryGetValue(a.ac.냧(), out socket))
            {
                Subscribe(a.ac.낒냓(), socket, new string[] { userId, a.ac.냲() });
                Subscribe(a.ac.낒냷(), socket, new string[] { userId });
                Subscribe(a.ac.낒냌(), socket, new string[] { userId, a.ac.냲() });
                Subscribe(a.ac.낒냊(), socket, new string[] { userId, a.ac.냲() });
                Subscribe(a.ac.낒냛(), socket, new string[] { userId, a.ac.냲() });
            }
        }

        /// <summary>
        /// Messages from any other websocket type are ignored.
        /// </summary>
        private void OnMessage(JObject message, GateIOWebsocketType type)
        {
            switch (type)
            {
                case GateIOWebsocketType.Spot:
                    HandleSpotMessage(message);
                    break;
                case GateIOWebsocketType.Futures:
                    HandleFuturesMessage(message);
                    break;
            }
        }

        /// <summary>
        /// The event, time and channel tokens must all exist, because calling ToString on a missing
        /// token fails, and a time that is not numeric makes long.Parse throw. A message with an
        /// error token is only logged. Otherwise only the event equal to a.ac.낾() is dispatched:
        /// its result token is read as an array, and one event is raised per item, in array order.
        /// Channels that match none of the branches are ignored.
        /// </summary>
        private void HandleSpotMessage(JObject message)
        {
            var eventName = ((JToken)message.SelectToken(a.ac.났())).ToString();
            var time = long.Parse(((JToken)message.SelectToken(a.ac.낡())).ToString());
            var channel = ((JToken)message.SelectToken(a.ac.낲())).ToString();

            JToken error = ((JToken)message.SelectToken(a.ac.낕()));
            if (error != null)
                Core.Instance.Loggers.Log($"{a.ac.난()}{a.ac.낵()}{channel}{a.ac.낢()}{error}{a.ac.낶()}", LoggingLevel.Error);
            else if (eventName == a.ac.낾())
            {
                JToken result = ((JToken)message.SelectToken(a.ac.낓()));

                if (channel == a.ac.냌())
                {
                    var items = result.ToObject<global::냎.냎넍[]>();
                    foreach (var item in items)
                        spotOrderReceived?.Invoke(item);
                }
                else if (channel == a.ac.낒낪())
                {
                    var items = result.ToObject<global::냎.냎나[]>();
                    foreach (var item in items)
                        spotBalanceReceived?.Invoke(item);
                }
                else if (channel == a.ac.낒낱())
                {
                    var items = result.ToObject<낰냧[]>();
                    foreach (var item in items)
                        spotTradeReceived?.Invoke(item);
                }
            }
        }

        /// <summary>
        /// Uses the same parsing and error rules as the spot handler, across five futures channels.
        /// These five are the channels subscribed on each futures socket, so every subscription has
        /// a matching branch.
        /// </summary>
        private void HandleFuturesMessage(JObject message)
        {
            var eventName = ((JToken)message.SelectToken(a.ac.났())).ToString();
            var time = long.Parse(((JToken)message.SelectToken(a.ac.낡())).ToString());
            var channel = ((JToken)message.SelectToken(a.ac.낲())).ToString();

            JToken error = ((JToken)message.SelectToken(a.ac.낕()));
            if (error != null)
                Core.Instance.Loggers.Log($"{a.ac.난()}{a.ac.낵()}{channel}{a.ac.낢()}{error}{a.ac.낶()}", LoggingLevel.Error);
            else if (eventName == a.ac.낾())
            {
                JToken result = ((JToken)message.SelectToken(a.ac.낓()));

                if (channel == a.ac.낒냓())
                {
                    var items = result.ToObject<낰냇[]>();
                    foreach (var item in items)
                        futuresOrderReceived?.Invoke(item);
                }
                else if (channel == a.ac.낒냷())
                {
                    var items = result.ToObject<global::냎.냎널[]>();
                    foreach (var item in items)
                        futuresBalanceReceived?.Invoke(item);
                }
                else if (channel == a.ac.낒냌())
                {
                    var items = result.ToObject<global::냎.냎냑[]>();
                    foreach (var item in items)
                        futuresPositionReceived?.Invoke(item);
                }
                else if (channel == a.ac.낒냊())
                {
                    var items = result.ToObject<global::냎.냎냏[]>();
                    foreach (var item in items)
                        futuresAutoOrderReceived?.Invoke(item);
                }
                else if (channel == a.ac.낒냛())
                {
                    var items = result.ToObject<낰냸[]>();
                    foreach (var item in items)
                        futuresTradeReceived?.Invoke(item);
                }
            }
        }

        /// <summary>
        /// Each of these three overrides runs the base step first and then passes OnMessage to the
        /// socket found at its key. Unlike SubscribeChannels, they use the indexer directly, so
        /// they expect that key to be present.
        /// </summary>
        protected override void 낒()
        {
            base.낒();
            낡넀[a.ac.넁()].낿(OnMessage);
        }

        protected override void 낭()
        {
            base.낭();
            낡넀[a.ac.넏()].낿(OnMessage);
        }

        protected override void 넌()
        {
            base.넌();
            낡넀[a.ac.냧()].낿(OnMessage);
        }

        #endregion
        #region AP 요청

        /// <summary>
        /// Send is a local function handed to the inherited 낿&lt;T&gt;, so a new client, timestamp
        /// and signature are made each time it is invoked. The signed path is prefix plus path,
        /// without the base URL. The query is signed on its own and added to the URL only when it
        /// is not empty.
        /// </summary>
        private 낰넎<T> SendGet<T>(string baseUrl, string prefix, string path, string query, string body, CancellationToken cancellation, out string error)
        {
            HttpResponseMessage Send()
            {
                using (var client = CreateClient(prefix + path, query, body, HttpMethod.Get))
                {
                    var url = baseUrl + prefix + path;
                    if (!string.IsNullOrEmpty(query))
                        url += a.ac.낭냗() + query;

                    // ResponseContentRead buffers the body before the client is disposed, so the
                    // body can be read later by 낿<T>. .Result blocks the calling thread.
                    return client.GetAsync(url, HttpCompletionOption.ResponseContentRead, cancellation)?.Result;
                }
            }

            return 낿<T>(Send, cancellation, out error);
        }

        /// <summary>
        /// Serializes with default settings, so null properties are kept in the body. That differs
        /// from PATCH and PUT, and the signature covers exactly this string.
        /// </summary>
        private 낰넎<T> SendPost<T>(string baseUrl, string prefix, string path, string query, object body, CancellationToken cancellation, out string error)
        {
            HttpResponseMessage Send()
            {
                var json = Newtonsoft.Json.JsonConvert.SerializeObject(body);
                using (var client = CreateClient(prefix + path, query, json, HttpMethod.Post))
                {
                    var content = new StringContent(json, Encoding.UTF8, a.ac.낒넌());
                    return client.PostAsync(baseUrl + prefix + path, content, cancellation)?.Result;
                }
            }

            return 낿<T>(Send, cancellation, out error);
        }

        /// <summary>
        /// Null properties are left out. A 낰납 with only Price set therefore sends no amount field.
        /// </summary>
        private 낰넎<T> SendPatch<T>(string baseUrl, string prefix, string path, string query, object body, CancellationToken cancellation, out string error)
        {
            HttpResponseMessage Send()
            {
                var json = Newtonsoft.Json.JsonConvert.SerializeObject(body, new JsonSerializerSettings
                {
                    NullValueHandling = NullValueHandling.Ignore
                });

                using (var client = CreateClient(prefix + path, query, json, HttpMethod.Patch))
                {
                    var content = new StringContent(json, Encoding.UTF8, a.ac.낒넌());
                    return client.PatchAsync(baseUrl + prefix + path, content, cancellation)?.Result;
                }
            }

            return 낿<T>(Send, cancellation, out error);
        }

        /// <summary>
        /// Same body handling as PATCH; only the verb and the HttpClient call differ.
        /// </summary>
        private 낰넎<T> SendPut<T>(string baseUrl, string prefix, string path, string query, object body, CancellationToken cancellation, out string error)
        {
            HttpResponseMessage Send()
            {
                var json = Newtonsoft.Json.JsonConvert.SerializeObject(body, new JsonSerializerSettings
                {
                    NullValueHandling = NullValueHandling.Ignore
                });

                using (var client = CreateClient(prefix + path, query, json, HttpMethod.Put))
                {
                    var content = new StringContent(json, Encoding.UTF8, a.ac.낒넌());
                    return client.PutAsync(baseUrl + prefix + path, content, cancellation)?.Result;
                }
            }

            return 낿<T>(Send, cancellation, out error);
        }

        /// <summary>
        /// The body argument is not used: null is signed, and CreateClient hashes its fallback
        /// string in its place. The query separator is appended even when the query is empty.
        /// </summary>
        private 낰넎<T> SendDelete<T>(string baseUrl, string prefix, string path, string query, object body, CancellationToken cancellation, out string error)
        {
            HttpResponseMessage Send()
            {
                using (var client = CreateClient(prefix + path, query, null, HttpMethod.Delete))
                    return client.DeleteAsync($"{baseUrl}{prefix}{path}{a.ac.낭냗()}{query}", cancellation)?.Result;
            }

            return 낿<T>(Send, cancellation, out error);
        }

        /// <summary>
        /// Builds a single-use client whose default headers carry the content type, the key, a
        /// timestamp and the signature. The caller disposes the client in its using block. The
        /// string to sign is the method, the path, the query, a lowercase hex SHA-512 of the body
        /// (or of the fallback when the body is null) and the timestamp, joined by a.ac.낒낣(). The
        /// path and query must be passed exactly as they appear in the request, or the signature
        /// will not match what is sent.
        /// </summary>
        private HttpClient CreateClient(string path, string query, string body, HttpMethod method)
        {
            var client = new HttpClient();

            client.DefaultRequestHeaders.Add(a.ac.낒낭(), a.ac.낒넌());
            client.DefaultRequestHeaders.Add(a.ac.낒냶(), apiKey);

            // Unix seconds from the local clock. The same value goes into the header and into the
            // signed string, so both agree.
            var timestamp = DateTimeOffset.Now.ToUnixTimeSeconds();
            client.DefaultRequestHeaders.Add(a.ac.낒냎(), timestamp.ToString());

            using (var sha = SHA512.Create())
            {
                var bodyBytes = Encoding.UTF8.GetBytes(body ?? a.ac.낫());
                var bodyHash = BitConverter.ToString(sha.ComputeHash(bodyBytes)).Replace(a.ac.낒낰(), a.ac.낫()).ToLowerInvariant();

                // HttpMethod formats as its method name, for example GET or PATCH.
                var signatureSource = $"{method}{a.ac.낒낣()}{path}{a.ac.낒낣()}{query}{a.ac.낒낣()}{bodyHash}{a.ac.낒낣()}{timestamp}";
                using (var hmac = new HMACSHA512(Encoding.UTF8.GetBytes(apiSecret)))
                {
                    var signature = hmac.ComputeHash(Encoding.UTF8.GetBytes(signatureSource));
                    client.DefaultRequestHeaders.Add(a.ac.낒냯(), BitConverter.ToString(signature).Replace(a.ac.낒낰(), a.ac.낫()).ToLowerInvariant());
                }
            }

            return client;
        }

        #endregion

        /// <summary>
        /// Pages backward from to, asking load for items older than the cursor. Each item at or
        /// after from is added if it is not newer than the cursor, and the cursor then moves to
        /// that item's time. An item older than from stops paging once the current page ends.
        /// Paging also stops when a page holds fewer than limit items. For example, with a limit of
        /// 100, a page of 100 items all after from gives one more request, and a following page of
        /// 40 ends the loop. The limit must equal the page size the load query asks for, or paging
        /// stops early or runs on.
        /// </summary>
        protected T[] LoadHistory<T>(Func<DateTime, T[]> load, DateTime from, DateTime to, int limit = 100) where T : global::냎.냎냛
        {
            var results = new List<T>();
            var cursor = to;

            var hasMore = true;
            while (hasMore)
            {
                var items = load(cursor);
                // An empty or null page ends paging.
                if (items == null || items.Length == 0)
                    break;

                foreach (var item in items)
                {
                    if (item.Time < from)
                        hasMore = false;
                    else
                    {
                        // If a page is not newest-first, an item later than the cursor is skipped
                        // but still moves the cursor. For example, with the cursor at 10:00, an
                        // item at 10:05 is dropped and the cursor becomes 10:05.
                        if (cursor >= item.Time)
                            results.Add(item);

                        cursor = item.Time;
                    }
                }

                if (hasMore)
                    hasMore = items.Length == limit;
            }

            return results.ToArray();
        }

        #region API 서명

        /// <summary>
        /// Signs a constant prefix, the channel, a second constant and the current Unix seconds
        /// with HMAC-SHA512 keyed by the secret. Each of the hash's 64 bytes is formatted through
        /// a.ac.냛(), and the builder's capacity of 128 allows two characters per byte. The auth
        /// object, the channel and the payload go out as one request through the socket's 낒.
        /// </summary>
        private void Subscribe(string channel, global::냎.냎냲 socket, string[] payload = null)
        {
            var signatureSource = $"{a.ac.냷()}{channel}{a.ac.냊()}{DateTimeOffset.Now.ToUnixTimeSeconds()}";
            var sourceBytes = Encoding.UTF8.GetBytes(signatureSource);

            string signature;
            using (var hmac = new HMACSHA512(Encoding.UTF8.GetBytes(apiSecret)))
            {
                var hash = hmac.ComputeHash(sourceBytes);
                var builder = new StringBuilder(hash.Length * 2);

                foreach (var value in hash)
                {
                    builder.AppendFormat(a.ac.냛(), value);
                }

                signature = builder.ToString();
            }

            var auth = new global::냎.냎낞(a.ac.낧(), apiKey, signature);

            // A null payload becomes the single entry a.ac.냲(); the futures calls pass their own
            // arrays instead.
            if (payload == null)
                payload = new[] { a.ac.냲() };

            var request = new 낰낵(auth)
            {
                Time = DateTimeOffset.Now.ToUnixTimeSeconds(),
                Channel = channel,
                Playload = payload
            };

            socket.낒(request);
        }

        #endregion
    }
}
