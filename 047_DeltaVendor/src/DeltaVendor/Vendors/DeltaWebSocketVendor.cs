/*
 * Connects to the Delta exchange through a signed REST API and a WebSocket stream, and turns both
 * into typed results and events. Connect opens the base connection, registers a stream listener
 * with the connection-manager factory, wires its callbacks and then authenticates over the socket.
 * REST calls build a DeltaHttpRequest, pass it through SendRequest, which signs each attempt with
 * fresh headers, and report errors through an out message. Paged queries hand a page-request local
 * function to GetPagedItems. Stream payloads arrive in OnAdapterMessageArrived and are raised as
 * typed events once AddOrdersWebSocketTopic has subscribed the account channels.
 */
namespace DeltaVendor.Vendors
{
    using global::DeltaVendor.API.Abstractions;
    using global::DeltaVendor.API.Constants;
    using global::DeltaVendor.API.Exceptions;
    using global::DeltaVendor.API.Helpers;
    using global::DeltaVendor.API.Models;
    using global::DeltaVendor.API.Requests;
    using StreamConnectionManager;
    using StreamConnectionManager.Abstractions;
    using StreamConnectionManager.Business;
    using StreamConnectionManager.Models;
    using System;
    using System.Collections.Generic;
    using System.Net.Http;
    using System.Text;
    using System.Text.Json;
    using System.Threading;
    using TradingPlatform.BusinessLayer;

    /// <summary>
    /// Holds one stream listener for its whole life, while the connection manager is only created
    /// by Connect, so every stream member depends on Connect having run first.
    /// </summary>
    internal class DeltaWebSocketVendor : DeltaVendorBase
    {
        /// <summary>
        /// Header names added to every REST request by CreatHttpClient: the signature, the API key
        /// and the Unix-seconds timestamp the signature was computed for.
        /// </summary>
        private const string SignatureHeader = "signature";
        private const string ApiKeyHeader = "api-key";
        private const string TimeStampHeader = "timestamp";

        private readonly DeltaVendorSettings vendorSettings;
        private readonly StreamConnectionListener streamConnectionListener;

        /// <summary>
        /// Null until Connect registers the listener, so PingTime, AddOrdersWebSocketTopic and
        /// WebSocketRequest need a prior Connect.
        /// </summary>
        private IStreamConnectionManager streamConnectionManager;

        /// <summary>
        /// These four events are raised only from OnAdapterMessageArrived, each for one payload
        /// type.
        /// </summary>
        internal event TradeOccuredHandler OnTradeOccuredEvent;

        internal event PositionUpdateHandler OnPositionUpdateEvent;

        internal event AssetUpdateHandler OnAssetUpdateEvent;

        internal event OrderBookUpdateHandler OnOrderBookUpdateEvent;

        public override TimeSpan? PingTime
        {
            get
            {
                // Reports the larger of the base ping and the stream manager's ping. For example,
                // 50 ms against 80 ms gives 80 ms. With nullable operands the comparison is false
                // when either side is null, so the manager's value is returned in that case.
                var pingTime = base.PingTime;
                var topicPingTime = this.streamConnectionManager.Ping;
                if (pingTime > topicPingTime)
                    return pingTime;
                return topicPingTime;
            }
        }

        /// <summary>
        /// Every stream subscription and the adapter use the configured API key as their topic.
        /// </summary>
        string WebSocketTopic => vendorSettings.ApiKey;

        public DeltaWebSocketVendor(DeltaVendorSettings vendorSettings)
            : base(vendorSettings)
        {
            this.vendorSettings = vendorSettings;
            // The listener name is the connection name followed by Constants.Terminal, and the
            // listener is created here so Disconnect can detach it even if Connect failed part
            // way.
            this.streamConnectionListener = new StreamConnectionListener($"{this.vendorSettings.ConnectionName}{Constants.Terminal}");
        }

        internal override bool Connect(CancellationToken cancellationToken, out string message)
        {
            // The base connection must succeed first; its failure message is passed straight back
            // through the out parameter.
            if (!base.Connect(cancellationToken, out message))
                return false;

            // Registers this vendor's listener and receives the shared manager. The reconnection
            // predicate returns false for every input, pings run every 30 seconds, and each
            // adapter is built by CreatWebSocketAdapter.
            this.streamConnectionManager = StreamConnectionManagerFactory.RegisterListener(
                this.streamConnectionListener,
                new StreamConnectionManagerConfig
                {
                    Endpoint = vendorSettings.Ws,
                    Limits = new StreamConnectionManagerLimits(10, 100, 200),
                    PingPeriod = TimeSpan.FromSeconds(30),
                    IsReconnectionAllowedPredicate = _ => false,
                    StreamAdapterFactory = new StreamAdapterFactory(CreatWebSocketAdapter)
                });

            // The message callback and the manager events are attached only after registration,
            // because the manager does not exist before that call.
            this.streamConnectionListener.SetOnMessageArrivedCallback(OnAdapterMessageArrived);
            this.streamConnectionManager.Error += this.OnError;
            this.streamConnectionManager.Log += this.OnLog;
            this.streamConnectionManager.StreamConnectionDisconnected += this.DisConnected;
            // Connection state comes from whether an error message has been recorded by this
            // point, for example by OnError during registration.
            this.IsConnected = string.IsNullOrEmpty(this.LastErrorMessage);

            // Authentication runs last; if it fails, its message (which may be null) is returned
            // and IsConnected keeps the value set above.
            if (!this.LogIn(cancellationToken, out message))
                return false;

            message = this.LastErrorMessage;
            return this.IsConnected;
        }

        internal override void Disconnect()
        {
            // The guard allows Disconnect to run when Connect never created the manager, for
            // example after the base connection failed.
            if (this.streamConnectionManager != null)
            {
                this.streamConnectionManager.Error -= this.OnError;
                this.streamConnectionManager.Log -= this.OnLog;
                this.streamConnectionManager.StreamConnectionDisconnected -= this.DisConnected;
            }

            if (this.streamConnectionListener != null)
            {
                // Removes the callback before unregistering, so no stream message reaches this
                // vendor once the listener is detached.
                this.streamConnectionListener.RemoveOnMessageArrivedCallback(OnAdapterMessageArrived);
                StreamConnectionManagerFactory.UnregisterListener(this.streamConnectionListener);
            }

            base.Disconnect();
        }

        /// <summary>
        /// Authenticates the socket by sending the API key, a Unix-seconds timestamp and a
        /// signature computed for that timestamp. Returns false with a null message when no
        /// response could be deserialized, and false with the server message when the response
        /// reports failure.
        /// </summary>
        private bool LogIn(CancellationToken cancellationToken, out string message)
        {
            message = null;

            // This request is never sent over HTTP; it only supplies GetSignature over the auth
            // topic with the secret key.
            using var request = new DeltaHttpRequest(this.vendorSettings.Ws, Topics.Auth, HttpMethod.Get, this.vendorSettings.SecretKey, JsonOptions);
            var timestamp = Core.Instance.TimeUtils.DateTimeUtcNow.ToUnixSeconds();

            var loginRequest = new DeltaWebSocketAuthorizationRequest
            {
                Payload = new DeltaWebSocketAuthorizationPayload
                {
                    ApiKey = this.vendorSettings.ApiKey,
                    Sign = request.GetSignature(timestamp),
                    Timestamp = timestamp
                }
            };

            // WebSocketRequest returns default for a non-JSON response, which the null check below
            // treats as failure.
            var response = this.WebSocketRequest<DeltaWebSocketAuthorizationResponse>(loginRequest, cancellationToken);
            if (response == null)
                return false;

            if (!response.IsSucess)
                message = response.Message;

            return response.IsSucess;
        }

        internal DeltaAsset[] GetAssets(CancellationToken cancellationToken, out string message)
        {
            // Each simple REST getter below copies FormattedError into message. Array results fall
            // back to an empty array, so callers get [] rather than null on failure.
            using var request = new DeltaHttpRequest(this.vendorSettings.Rest, Paths.Assets(), HttpMethod.Get, this.vendorSettings.SecretKey, JsonOptions);
            var response = this.SendRequest<DeltaAsset[]>(request, cancellationToken);
            message = response.FormattedError;

            return response.Result ?? [];
        }

        internal DeltaWalletBalance GetWalletBalance(CancellationToken cancellationToken, out string message)
        {
            using var request = new DeltaHttpRequest(this.vendorSettings.Rest, Paths.Balance(), HttpMethod.Get, this.vendorSettings.SecretKey, JsonOptions);
            var response = this.SendRequest<DeltaWalletBalance>(request, cancellationToken);
            message = response.FormattedError;

            // Unlike the array getters, this returns null when the request produced no result.
            return response.Result;
        }

        internal DeltaOrder[] GetOrders(CancellationToken cancellationToken, out string message)
        {
            // Each paged query below defines RequestPage, which GetPagedItems calls with an after
            // cursor. A null cursor sends no after parameter, and every page asks for up to 1000
            // items.
            var pageSize = 1000;

            DeltaVendorRequestResult<DeltaOrder[]> RequestPage(string after)
            {
                using var request = new DeltaHttpRequest(this.vendorSettings.Rest, Paths.Orders(), HttpMethod.Get, this.vendorSettings.SecretKey, JsonOptions)
                    .SetParameter("page_size", pageSize);

                if (after != null)
                    request.SetParameter("after", after);

                return SendRequest<DeltaOrder[]>(request, cancellationToken);
            }

            return this.GetPagedItems(RequestPage, cancellationToken, out message);
        }

        internal DeltaPosition[] GetPositions(CancellationToken cancellationToken, out string message)
        {
            using var request = new DeltaHttpRequest(this.vendorSettings.Rest, Paths.Positions(), HttpMethod.Get, this.vendorSettings.SecretKey, JsonOptions);
            var response = this.SendRequest<DeltaPosition[]>(request, cancellationToken);
            message = response.FormattedError;

            return response.Result ?? [];
        }

        internal OrdersHistory[] GetOrderHistory(CandlesRequest candlesInterval, DateTime from, DateTime to, CancellationToken cancellationToken, out string message, Action<float> progress = null)
        {
            // Times are sent in microseconds: milliseconds times 1000, so one second after the
            // epoch is 1000 ms and becomes 1,000,000.
            var startTime = from.ToUnixMilliseconds() * 1000;
            var endTime = to.ToUnixMilliseconds() * 1000;
            var pageSize = 1000;

            DeltaVendorRequestResult<OrdersHistory[]> RequestPage(string after)
            {
                using var request = new DeltaHttpRequest(this.vendorSettings.Rest, Paths.FillsHistory(), HttpMethod.Get, this.vendorSettings.SecretKey, JsonOptions)
                    .SetParameter("start_time", startTime)
                    .SetParameter("end_time", endTime)
                    .SetParameter("page_size", pageSize);

                // A null interval sends no product_id, so the query covers fills for all products;
                // the id is sent as a string here, whereas tick history sends it as a long.
                if (candlesInterval != null)
                    request.SetParameter("product_id", (string)candlesInterval.Id);

                if (after != null)
                    request.SetParameter("after", after);

                return SendRequest<OrdersHistory[]>(request, cancellationToken);
            }

            return this.GetPagedItems(RequestPage, cancellationToken, out message, progress);
        }

        internal OrdersHistory[] GetOrderHistory(DateTime from, DateTime to, CancellationToken cancellationToken, out string message, Action<float> progress = null)
        {
            // Delegates with a null candles request so no product filter is applied.
            return this.GetOrderHistory(null, from, to, cancellationToken, out message, progress);
        }

        internal DeltaOrder[] GetHistoricalOrders(DateTime from, DateTime to, CancellationToken cancellationToken, out string message, Action<float> progress = null)
        {
            var startTime = from.ToUnixMilliseconds() * 1000;
            var endTime = to.ToUnixMilliseconds() * 1000;
            var pageSize = 1000;

            DeltaVendorRequestResult<DeltaOrder[]> RequestPage(string after)
            {
                // Same window and paging as fill history, but against the order-history path and
                // with no product filter.
                using var request = new DeltaHttpRequest(this.vendorSettings.Rest, Paths.OrdersHistory(), HttpMethod.Get, this.vendorSettings.SecretKey, JsonOptions)
                    .SetParameter("start_time", startTime)
                    .SetParameter("end_time", endTime)
                    .SetParameter("page_size", pageSize);

                if (after != null)
                    request.SetParameter("after", after);

                return SendRequest<DeltaOrder[]>(request, cancellationToken);
            }

            return this.GetPagedItems(RequestPage, cancellationToken, out message, progress);
        }

        internal Tick[] GetTickHistory(Product product, ProductTypes productTypes, DateTime from, DateTime to, CancellationToken cancellationToken, out string message, Action<float> progress = null)
        {
            var startTime = from.ToUnixMilliseconds() * 1000;
            var endTime = to.ToUnixMilliseconds() * 1000;
            var pageSize = 1000;

            DeltaVendorRequestResult<Tick[]> RequestPage(string after)
            {
                // The product id and the converted contract types are sent on every page together
                // with the microsecond time window.
                using var httpRequest = new DeltaHttpRequest(this.vendorSettings.Rest, Paths.TradeHistory(), HttpMethod.Get, this.vendorSettings.SecretKey, JsonOptions)
                    .SetParameter("start_time", startTime)
                    .SetParameter("end_time", endTime)
                    .SetParameter("page_size", pageSize)
                    .SetParameter("product_id", (long)product.Id)
                    .SetParameter("contract_types", EnumHelper.Convert(productTypes));

                if (after != null)
                    httpRequest.SetParameter("after", after);

                return SendRequest<Tick[]>(httpRequest, cancellationToken);
            }

            return this.GetPagedItems(RequestPage, cancellationToken, out message, progress);
        }

        internal DeltaOrder PlaceOrder(PlaceOrderRequest request, CancellationToken cancellationToken, out string message)
        {
            // Only product_id is always sent; each optional field below is added only when the
            // request supplies it, so unset fields are left out of the JSON body rather than sent
            // as null.
            using var httpRequest = new DeltaHttpRequest(this.vendorSettings.Rest, Paths.Orders(), HttpMethod.Post, this.vendorSettings.SecretKey, JsonOptions)
                .SetParameter("product_id", (long)request.Symbol.Id);

            if (request.Side.HasValue)
                httpRequest.SetParameter("side", EnumHelper.Convert(request.Side.Value));

            if (request.LimitPrice.HasValue)
                httpRequest.SetParameter("limit_price", request.LimitPrice.Value);

            if (request.OrderType.HasValue)
                httpRequest.SetParameter("order_type", EnumHelper.Convert(request.OrderType.Value));

            if (request.StopOrderType.HasValue)
                httpRequest.SetParameter("stop_order_type", EnumHelper.Convert(request.StopOrderType.Value));

            if (request.TimeInForce.HasValue)
                httpRequest.SetParameter("time_in_force", EnumHelper.Convert(request.TimeInForce.Value));

            if (request.StopPrice.HasValue)
                httpRequest.SetParameter("stop_price", request.StopPrice.Value);

            if (request.Size.HasValue)
                httpRequest.SetParameter("size", request.Size.Value);

            if (request.TrailAmount.HasValue)
                httpRequest.SetParameter("trail_amount", request.TrailAmount.Value);

            if (request.IsPostOnly.HasValue)
                httpRequest.SetParameter("post_only", request.IsPostOnly.Value);

            if (request.ReduceOnly.HasValue)
                httpRequest.SetParameter("reduce_only", request.ReduceOnly.Value);

            if (request.CloseOnTrigger.HasValue)
                httpRequest.SetParameter("close_on_trigger", request.CloseOnTrigger.Value);

            // A client order id is left out when it is null and also when it is empty.
            if (!string.IsNullOrEmpty(request.ClientOrderId))
                httpRequest.SetParameter("client_order_id", request.ClientOrderId);

            if (request.TakeProfitPrice.HasValue)
                httpRequest.SetParameter("take_profit_price", request.TakeProfitPrice.Value);

            if (request.StopLossPrice.HasValue)
                httpRequest.SetParameter("stop_loss_price", request.StopLossPrice.Value);

            var response = this.SendRequest<DeltaOrder>(httpRequest, cancellationToken);
            message = response.FormattedError;

            return response.Result;
        }

        internal DeltaOrder ModifyOrder(ModifyOrderRequest request, CancellationToken cancellationToken, out string message)
        {
            // Modification always identifies the order by product id and order id, and only limit
            // price, stop price, size and post-only can change.
            using var httpRequest = new DeltaHttpRequest(this.vendorSettings.Rest, Paths.Orders(), HttpMethod.Put, this.vendorSettings.SecretKey, JsonOptions)
                .SetParameter("product_id", (long)request.Symbol.Id)
                .SetParameter("id", request.OrderId);

            if (request.LimitPrice.HasValue)
                httpRequest.SetParameter("limit_price", request.LimitPrice.Value);

            if (request.StopPrice.HasValue)
                httpRequest.SetParameter("stop_price", request.StopPrice.Value);

            if (request.Size.HasValue)
                httpRequest.SetParameter("size", request.Size.Value);

            if (request.IsPostOnly.HasValue)
                httpRequest.SetParameter("post_only", request.IsPostOnly.Value);

            var response = this.SendRequest<DeltaOrder>(httpRequest, cancellationToken);
            message = response.FormattedError;

            return response.Result;
        }

        internal DeltaOrder CancelOrder(CancelOrderRequest request, CancellationToken cancellationToken, out string message)
        {
            // DELETE is not GET, so SendRequest puts these two parameters in a JSON body rather
            // than in the query string.
            using var httpRequest = new DeltaHttpRequest(this.vendorSettings.Rest, Paths.Orders(), HttpMethod.Delete, this.vendorSettings.SecretKey, JsonOptions)
                .SetParameter("product_id", (long)request.Symbol.Id)
                .SetParameter("id", request.OrderId);

            var response = this.SendRequest<DeltaOrder>(httpRequest, cancellationToken);
            message = response.FormattedError;
            return response.Result;
        }

        internal DeltaOrder CloseAllPositions(CloseAllPositionsRequest request, CancellationToken cancellationToken, out string message)
        {
            using var httpRequest = new DeltaHttpRequest(this.vendorSettings.Rest, Paths.ClosePositions(), HttpMethod.Post, this.vendorSettings.SecretKey, JsonOptions)
                .SetParameter("product_id", (long)request.Symbol.Id);

            // Stop-loss and take-profit are sent as nested JSON objects, each with an order type
            // and a stop price, and each only when supplied.
            if (request.StopLoss != null)
                httpRequest.SetParameter("stop_loss_order", new Dictionary<string, object>
                {
                    ["order_type"] = EnumHelper.Convert(request.StopLoss.OrderType),
                    ["stop_price"] = request.StopLoss.StopPrice
                });

            if (request.TakeProfit != null)
                httpRequest.SetParameter("take_profit_order", new Dictionary<string, object>
                {
                    ["order_type"] = EnumHelper.Convert(request.TakeProfit.OrderType),
                    ["stop_price"] = request.TakeProfit.StopPrice
                });

            var response = this.SendRequest<DeltaOrder>(httpRequest, cancellationToken);
            message = response.FormattedError;

            return response.Result;
        }

        private void OnAdapterMessageArrived(StreamMetadata metadata, object payload)
        {
            // Dispatches on the payload's runtime type; payloads of any other type are dropped
            // without raising an event.
            switch (payload)
            {
                case DeltaOrder order:
                    // An order payload is reported through the trade event.
                    this.OnTradeOccuredEvent?.Invoke(order);
                    break;

                case DeltaPosition position:
                    this.OnPositionUpdateEvent?.Invoke(position);
                    break;

                case OrderBook orderBook:
                    this.OnOrderBookUpdateEvent?.Invoke(orderBook);
                    break;

                case DeltaAsset asset:
                    this.OnAssetUpdateEvent?.Invoke(asset);
                    break;
            }
        }

        /// <summary>
        /// Subscribes this listener to orders, positions, order book and fills in one call, all
        /// keyed by the API key topic; the manager must already exist from Connect.
        /// </summary>
        internal void AddOrdersWebSocketTopic(CancellationToken cancellationToken)
        {
            var subscribe = new List<StreamMetadata>
            {
                new() { Name = Topics.AccountOrders, Topic = WebSocketTopic },
                new() { Name = Topics.AccountPositions, Topic = WebSocketTopic },
                new() { Name = Topics.OrderBook, Topic = WebSocketTopic },
                new() { Name = Topics.AccountFills, Topic = WebSocketTopic },
            };

            this.streamConnectionManager.Subscribe(this.streamConnectionListener, subscribe.ToArray(), null);
        }

        private DeltaVendorRequestResult<T> SendRequest<T>(DeltaHttpRequest request, CancellationToken cancellationToken)
        {
            // Every attempt runs inside the lambda, so each retry builds a new HttpClient whose
            // timestamp and signature are computed at that moment.
            var response = this.PerformWithRetries<DeltaVendorRequestResult<T>>(() =>
            {
                // GET requests carry their parameters in UrlAndQuery and send no body.
                if (request.Method == HttpMethod.Get)
                {
                    using var httpClient = this.CreatHttpClient(request);
                    return httpClient.GetAsync(request.UrlAndQuery, cancellationToken)?.Result;
                }

                // Other methods serialize the request parameters with the shared JSON options into
                // a UTF-8 body posted to the bare URL.
                var parameters = request.GetParameters();
                using var httpClient1 = this.CreatHttpClient(request);
                using var body = new StringContent(JsonSerializer.Serialize(parameters, JsonOptions), Encoding.UTF8, Constants.Json);
                using var httpRequest = new HttpRequestMessage(request.Method, request.Url) { Content = body };
                return httpClient1.SendAsync(httpRequest, cancellationToken)?.Result;
            }, cancellationToken, true);

            return response;
        }

        private T WebSocketRequest<T>(DeltaWebSocketRequest request, CancellationToken cancellationToken)
        {
            // The connection key is the API key with a null second part; only a JsonDocument reply
            // is deserialized into T.
            var response = this.streamConnectionManager.SendRequest(new StreamConnectionKey(this.vendorSettings.ApiKey, null), request, cancellationToken);
            if (response is JsonDocument document)
            {
                var result = JsonSerializer.Deserialize<T>(document);
                return result;
            }

            return default;
        }

        private HttpClient CreatHttpClient(DeltaHttpRequest request)
        {
            // A new client per call carries the user agent plus the signature headers for this
            // request. The timestamp header is the same Unix-seconds value the signature was
            // computed with, so the two always match.
            var httpClient = new HttpClient
            {
                DefaultRequestHeaders = { { "User-Agent", Constants.UserAgent } }
            };

            var epochTimestamp = Core.Instance.TimeUtils.DateTimeUtcNow.ToUnixSeconds();
            httpClient.DefaultRequestHeaders.Add(SignatureHeader, request.GetSignature(epochTimestamp));
            httpClient.DefaultRequestHeaders.Add(ApiKeyHeader, this.vendorSettings.ApiKey);
            httpClient.DefaultRequestHeaders.Add(TimeStampHeader, epochTimestamp.ToString());

            return httpClient;
        }

        private IStreamConnectionAdapter CreatWebSocketAdapter(string topicName)
        {
            // Each adapter receives the shared JSON options, the connection name and the API key
            // topic.
            return new TerminalWebSocketAdapter(this.JsonOptions, this.vendorSettings.ConnectionName, this.WebSocketTopic);
        }
    }
}
