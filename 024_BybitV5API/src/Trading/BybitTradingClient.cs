using System.Net.Http;
using BybitV5API.API;
using BybitV5API.API.Models;
using BybitV5API.API.RateLimit;
using BybitV5API.API.RequestBuilders;
using BybitV5API.API.Requests;
using BybitV5API.API.Responses;
using BybitV5API.ConnectionManager;
using BybitV5API.ConnectionManager.Adapters;
using BybitV5API.ConnectionManager.WebSocketManager;
using BybitV5API.Market;
using BybitV5API.SyncServerTime;
using BybitV5API.Utils;
using StreamConnectionManager.Models;

namespace BybitV5API.Trading
{
    /// <summary>
    /// Account and trading client: everything the market client does, plus signed REST requests
    /// (account, positions, orders, executions, settings), the authorized private stream (order,
    /// position, execution and wallet pushes raised as events) and the authorized trading stream
    /// that places, amends and cancels orders. Signed requests carry the server-synchronized time.
    /// </summary>
    public class BybitTradingClient : BybitMarketClient, IBybitServerTimeProvider
    {
        private const string PRIVATE_WEBSOCKET_LISTENER_ID = "Private";
        private const string TRADING_WEBSOCKET_LISTENER_ID = "Trading";

        private const string AUTH = "auth";
        private const string ORDER_CREATE = "order.create";
        private const string ORDER_AMEND = "order.amend";
        private const string ORDER_CANCEL = "order.cancel";

        private const int WEBSOCKET_RECV_WINDOW = 5000;
        private const int WEBSOCKET_AUTH_EXPIRES_MS = 10_000;

        private static readonly string[] PrivateTopics =
        [
            BybitTradingTopicType.ORDER,
            BybitTradingTopicType.POSITION,
            BybitTradingTopicType.EXECUTION,
            BybitTradingTopicType.WALLET
        ];

        private readonly HttpClient signedHttpClient;
        private readonly BybitRateLimitManager rateLimits;
        private readonly BybitSyncServerTimestampManager serverTime;
        private readonly BybitPrivateWebsocketManager privateWebSocketManager;
        private readonly BybitTradingWebsocketManager tradingWebSocketManager;

        public event BybitOnWalletEventHandler OnWallet;
        public event BybitOnPositionEventHandler OnPosition;
        public event BybitOnOrderEventHandler OnOrder;
        public event BybitOnExecutionEventHandler OnExecution;

        public BybitTradingClient(IBybitClientSettings settings) : base(settings)
        {
            signedHttpClient = new HttpClient();
            if (!string.IsNullOrEmpty(settings.SiteId))
                signedHttpClient.DefaultRequestHeaders.Add("x-site-id", settings.SiteId);

            rateLimits = new BybitRateLimitManager();
            serverTime = new BybitSyncServerTimestampManager(this);
            privateWebSocketManager = new BybitPrivateWebsocketManager();
            tradingWebSocketManager = new BybitTradingWebsocketManager();
        }

        public override bool IsConnected => base.IsConnected && privateWebSocketManager.IsConnected && tradingWebSocketManager.IsConnected;

        public override string LastErrorMessage =>
            base.LastErrorMessage
            ?? NullIfEmpty(privateWebSocketManager.LastErrorMessage)
            ?? NullIfEmpty(tradingWebSocketManager.LastErrorMessage);

        #region Connection

        /// <summary>
        /// Connects the market streams, synchronizes the server time, then opens and authorizes the
        /// private stream (subscribing its order, position, execution and wallet topics) and the
        /// trading stream.
        /// </summary>
        public override bool Connect(CancellationToken token, string connectionName, out string error)
        {
            if (!base.Connect(token, connectionName, out error) || token.IsCancellationRequested)
                return false;

            serverTime.Start();

            privateWebSocketManager.Connect(
                new BybitStreamListener(connectionName + $"_{PRIVATE_WEBSOCKET_LISTENER_ID}", Settings.PrivateWss),
                new StreamConnectionManagerConfig
                {
                    Endpoint = Settings.PrivateWss,
                    Limits = new StreamConnectionManagerLimits(10, 10, 10),
                    PingPeriod = TimeSpan.FromSeconds(20),
                    IsReconnectionAllowedPredicate = _ => false,
                    StreamAdapterFactory = _ => new BybitPrivateStreamConnectionAdapter(JsonSerializeOptions, false, Settings.ApiKey)
                });
            privateWebSocketManager.OnMessageReceived += PrivateWebSocketManager_OnMessageReceived;
            privateWebSocketManager.OnError += WebSocketManager_OnError;
            privateWebSocketManager.OnLog += WebSocketManager_OnLog;

            var privateAuth = privateWebSocketManager.SendRequest(Settings.ApiKey, CreateAuthRequest(), token);
            if (privateAuth is null || !privateAuth.IsSuccess)
            {
                error = privateAuth?.FormattedError ?? LastErrorMessage ?? "Private stream authorization failed.";
                return false;
            }

            foreach (var topic in PrivateTopics)
                privateWebSocketManager.Subscribe(new StreamMetadata { Name = topic, Topic = Settings.ApiKey });

            if (token.IsCancellationRequested)
                return false;

            tradingWebSocketManager.Connect(
                new BybitStreamListener(connectionName + $"_{TRADING_WEBSOCKET_LISTENER_ID}", Settings.TradingWss),
                new StreamConnectionManagerConfig
                {
                    Endpoint = Settings.TradingWss,
                    Limits = new StreamConnectionManagerLimits(10, 10, 10),
                    PingPeriod = TimeSpan.FromSeconds(20),
                    IsReconnectionAllowedPredicate = _ => false,
                    StreamAdapterFactory = _ => new BybitTradingStreamConnectionAdapter(JsonSerializeOptions)
                });
            tradingWebSocketManager.OnError += WebSocketManager_OnError;
            tradingWebSocketManager.OnLog += WebSocketManager_OnLog;

            var tradingAuth = tradingWebSocketManager.SendRequest(Settings.ApiKey, CreateAuthRequest(), token);
            if (tradingAuth is null || !tradingAuth.IsSuccess)
            {
                error = tradingAuth?.FormattedError ?? LastErrorMessage ?? "Trading stream authorization failed.";
                return false;
            }

            error = LastErrorMessage;
            return IsConnected;
        }

        public override void Disconnect()
        {
            base.Disconnect();

            privateWebSocketManager.OnMessageReceived -= PrivateWebSocketManager_OnMessageReceived;
            privateWebSocketManager.OnError -= WebSocketManager_OnError;
            privateWebSocketManager.OnLog -= WebSocketManager_OnLog;
            privateWebSocketManager.Disconnect();

            tradingWebSocketManager.OnError -= WebSocketManager_OnError;
            tradingWebSocketManager.OnLog -= WebSocketManager_OnLog;
            tradingWebSocketManager.Disconnect();

            serverTime.Stop();
            signedHttpClient.Dispose();
        }

        /// <summary>
        /// Stream authorization: args are the API key, an expiry (ms) and the hex HMAC-SHA256 of
        /// "GET/realtime" + expiry.
        /// </summary>
        private BybitWebSocketRequest CreateAuthRequest()
        {
            var expires = GetTimestamp() + WEBSOCKET_AUTH_EXPIRES_MS;
            var signature = BybitSignGenerator.CreateHexSignature(Settings.SecretKey, "GET/realtime" + expires).ToLowerInvariant();

            return new BybitWebSocketRequest
            {
                Op = AUTH,
                Args = [Settings.ApiKey, expires, signature]
            };
        }

        private void PrivateWebSocketManager_OnMessageReceived(StreamMetadata meta, object message)
        {
            switch (message)
            {
                case BybitWebSocketTradingDataResponse<BybitOrder[]> orders when orders.Data != null:
                    foreach (var order in orders.Data)
                        OnOrder?.Invoke(order);
                    break;
                case BybitWebSocketTradingDataResponse<BybitPosition[]> positions when positions.Data != null:
                    foreach (var position in positions.Data)
                        OnPosition?.Invoke(position);
                    break;
                case BybitWebSocketTradingDataResponse<BybitExecution[]> executions when executions.Data != null:
                    foreach (var execution in executions.Data)
                        OnExecution?.Invoke(execution);
                    break;
                case BybitWebSocketTradingDataResponse<BybitWalletBalance[]> wallets when wallets.Data != null:
                    foreach (var wallet in wallets.Data)
                        OnWallet?.Invoke(wallet);
                    break;
            }
        }

        #endregion

        #region Server time

        /// <summary>
        /// Reads the exchange time (/v5/market/time). On success the out value is the server time
        /// text, which the time manager takes as its sign of success; on failure it is null.
        /// </summary>
        public long GetNanoServerTime(CancellationToken token, out string error)
        {
            using var builder = new BybitPublicRequestBuilder(Settings.ServerTimeRest + "/v5/market/time");
            var response = SendRestGetPublicRequest<BybitServerTime>(builder, token);

            if (!response.IsSuccess || response.Result is null)
            {
                error = null;
                return 0;
            }

            error = response.Result.TimeNano.ToString();
            return response.Result.TimeNano;
        }

        private long GetTimestamp()
        {
            if (!serverTime.IsStarted)
                serverTime.Start();

            return serverTime.GetSyncTimestamp();
        }

        #endregion

        #region Account

        public BybitApiKeyInformation GetApiKeyInformation(CancellationToken token, ref string error)
        {
            var response = SendSignedGet<BybitApiKeyInformation>("/v5/user/query-api", null, token);
            error = ErrorOf(response);
            return response.Result;
        }

        public BybitAccountInfo GetAccountInfo(CancellationToken token, ref string error)
        {
            var response = SendSignedGet<BybitAccountInfo>("/v5/account/info", null, token);
            error = ErrorOf(response);
            return response.Result;
        }

        public BybitFeeRate[] GetFeeRates(BybitCategory category, CancellationToken token, ref string error)
        {
            rateLimits.GetFeeRates.WaitMyTurn(token);
            var response = SendSignedGet<BybitRestListResult<BybitFeeRate>>("/v5/account/fee-rate",
                b => b.AddOrUpdateParameter("category", category.GetEnumMember()), token);
            error = ErrorOf(response);
            return response.Result?.List ?? [];
        }

        public BybitWalletBalance[] GetWalletBalance(BybitAccountType accountType, CancellationToken token, out string error)
        {
            rateLimits.GetWalletBalances.WaitMyTurn(token);
            var response = SendSignedGet<BybitRestListResult<BybitWalletBalance>>("/v5/account/wallet-balance",
                b => b.AddOrUpdateParameter("accountType", accountType.GetEnumMember()), token);
            error = ErrorOf(response);
            return response.Result?.List ?? [];
        }

        #endregion

        #region Positions

        /// <summary>
        /// Linear positions, requested per settle coin of the given symbols.
        /// </summary>
        public BybitPosition[] GetLinearPositions(IEnumerable<BybitSymbol> symbols, CancellationToken token, ref string error) =>
            GetPositionsBySettleCoins(BybitCategory.Linear, symbols, token, ref error);

        public BybitPosition[] GetInversePositions(IEnumerable<BybitSymbol> symbols, CancellationToken token, ref string error) =>
            GetPositionsBySettleCoins(BybitCategory.Inverse, symbols, token, ref error);

        public BybitPosition[] GetOptionOpenPositions(CancellationToken token, ref string error)
        {
            error = null;
            return GetAllPages<BybitPosition>("/v5/position/list",
                b => b.AddOrUpdateParameter("category", BybitCategory.Option.GetEnumMember()).AddOrUpdateParameter("limit", 200L),
                () => { }, token, ref error);
        }

        private BybitPosition[] GetPositionsBySettleCoins(BybitCategory category, IEnumerable<BybitSymbol> symbols, CancellationToken token, ref string error)
        {
            error = null;
            var result = new List<BybitPosition>();

            foreach (var settleCoin in symbols.Select(s => s.SettleCoin).Where(c => !string.IsNullOrEmpty(c)).Distinct())
            {
                result.AddRange(GetAllPages<BybitPosition>("/v5/position/list",
                    b => b.AddOrUpdateParameter("category", category.GetEnumMember())
                        .AddOrUpdateParameter("settleCoin", settleCoin)
                        .AddOrUpdateParameter("limit", 200L),
                    () => rateLimits.OpenPositions.WaitMyTurn(category, token), token, ref error));

                if (!string.IsNullOrEmpty(error) || token.IsCancellationRequested)
                    break;
            }

            return result.ToArray();
        }

        public bool SetTradingStop(BybitPlaceTradingStopRequest request, CancellationToken token, out string error)
        {
            var response = SendSignedPost("/v5/position/trading-stop", b =>
            {
                b.AddOrUpdateParameter("category", request.Symbol.Category.GetEnumMember())
                    .AddOrUpdateParameter("symbol", request.Symbol.BybitSymbolId)
                    .AddOrUpdateParameter("positionIdx", (long)(request.PositionIdx ?? BybitPositionIdx.OneWay))
                    .AddOrUpdateParameter("tpslMode", (request.TpSlMode ?? BybitTpSlMode.Full).GetEnumMember());

                if (request.TakeProfitPrice.HasValue)
                    b.AddOrUpdateParameter("takeProfit", request.TakeProfitPrice.Value);
                if (request.TakeProfitQty.HasValue)
                    b.AddOrUpdateParameter("tpSize", request.TakeProfitQty.Value);
                if (request.TakeProfitTriggerPrice.HasValue)
                    b.AddOrUpdateParameter("tpTriggerBy", request.TakeProfitTriggerPrice.Value.GetEnumMember());
                if (request.StopLossPrice.HasValue)
                    b.AddOrUpdateParameter("stopLoss", request.StopLossPrice.Value);
                if (request.StopLossQty.HasValue)
                    b.AddOrUpdateParameter("slSize", request.StopLossQty.Value);
                if (request.StopLossTriggerPrice.HasValue)
                    b.AddOrUpdateParameter("slTriggerBy", request.StopLossTriggerPrice.Value.GetEnumMember());
                if (request.TrailingStop.HasValue)
                    b.AddOrUpdateParameter("trailingStop", request.TrailingStop.Value);
                if (request.ActivePrice.HasValue)
                    b.AddOrUpdateParameter("activePrice", request.ActivePrice.Value);
            }, token);

            error = ErrorOf(response);
            return response.IsSuccess;
        }

        /// <summary>
        /// Switches a symbol between cross (tradeMode 0) and isolated (tradeMode 1) margin.
        /// </summary>
        public bool SwitchMarginMode(BybitSymbol symbol, BybitMarginMode mode, int buyLeverage, int sellLeverage, CancellationToken token, ref string error)
        {
            var response = SendSignedPost("/v5/position/switch-isolated", b => b
                .AddOrUpdateParameter("category", symbol.Category.GetEnumMember())
                .AddOrUpdateParameter("symbol", symbol.BybitSymbolId)
                .AddOrUpdateParameter("tradeMode", mode == BybitMarginMode.Isolated ? 1L : 0L)
                .AddOrUpdateParameter("buyLeverage", (long)buyLeverage)
                .AddOrUpdateParameter("sellLeverage", (long)sellLeverage), token);

            error = ErrorOf(response);
            return response.IsSuccess;
        }

        public bool SetLeverage(BybitSymbol symbol, double buyLeverage, double sellLeverage, CancellationToken token, out string error)
        {
            rateLimits.SetLeverage.WaitMyTurn(symbol.Category, token);
            var response = SendSignedPost("/v5/position/set-leverage", b => b
                .AddOrUpdateParameter("category", symbol.Category.GetEnumMember())
                .AddOrUpdateParameter("symbol", symbol.BybitSymbolId)
                .AddOrUpdateParameter("buyLeverage", buyLeverage)
                .AddOrUpdateParameter("sellLeverage", sellLeverage), token);

            error = ErrorOf(response);
            return response.IsSuccess;
        }

        /// <summary>
        /// Switches a symbol between one-way (mode 0) and hedge (mode 3) positions.
        /// </summary>
        public bool PositionModeSwitch(BybitSymbol symbol, BybitPositionMode mode, CancellationToken token, out string error)
        {
            var response = SendSignedPost("/v5/position/switch-mode", b => b
                .AddOrUpdateParameter("category", symbol.Category.GetEnumMember())
                .AddOrUpdateParameter("symbol", symbol.BybitSymbolId)
                .AddOrUpdateParameter("mode", mode == BybitPositionMode.Hedge ? 3L : 0L), token);

            error = ErrorOf(response);
            return response.IsSuccess;
        }

        #endregion

        #region Orders

        public BybitOrder[] GetSpotOpenOrders(CancellationToken token, BybitOrderFilter[] filters, ref string error)
        {
            error = null;
            var result = new List<BybitOrder>();

            foreach (var filter in filters)
            {
                result.AddRange(GetAllPages<BybitOrder>("/v5/order/realtime",
                    b => b.AddOrUpdateParameter("category", BybitCategory.Spot.GetEnumMember())
                        .AddOrUpdateParameter("orderFilter", filter.GetEnumMember())
                        .AddOrUpdateParameter("limit", 50L),
                    () => rateLimits.OpenOrders.WaitMyTurn(BybitCategory.Spot, token), token, ref error));

                if (!string.IsNullOrEmpty(error) || token.IsCancellationRequested)
                    break;
            }

            return result.ToArray();
        }

        public BybitOrder[] GetLinearOpenOrdersBySettleCoins(string[] settleCoins, CancellationToken token, ref string error) =>
            GetOpenOrdersBySettleCoins(BybitCategory.Linear, settleCoins, token, ref error);

        public BybitOrder[] GetInverseOpenOrdersBySettleCoins(string[] settleCoins, CancellationToken token, ref string error) =>
            GetOpenOrdersBySettleCoins(BybitCategory.Inverse, settleCoins, token, ref error);

        public BybitOrder[] GetOptionOpenOrders(CancellationToken token, ref string error)
        {
            error = null;
            return GetAllPages<BybitOrder>("/v5/order/realtime",
                b => b.AddOrUpdateParameter("category", BybitCategory.Option.GetEnumMember()).AddOrUpdateParameter("limit", 50L),
                () => rateLimits.OpenOrders.WaitMyTurn(BybitCategory.Option, token), token, ref error);
        }

        private BybitOrder[] GetOpenOrdersBySettleCoins(BybitCategory category, string[] settleCoins, CancellationToken token, ref string error)
        {
            error = null;
            var result = new List<BybitOrder>();

            foreach (var settleCoin in settleCoins)
            {
                result.AddRange(GetAllPages<BybitOrder>("/v5/order/realtime",
                    b => b.AddOrUpdateParameter("category", category.GetEnumMember())
                        .AddOrUpdateParameter("settleCoin", settleCoin)
                        .AddOrUpdateParameter("limit", 50L),
                    () => rateLimits.OpenOrders.WaitMyTurn(category, token), token, ref error));

                if (!string.IsNullOrEmpty(error) || token.IsCancellationRequested)
                    break;
            }

            return result.ToArray();
        }

        /// <summary>
        /// Orders of one category created within the range (the exchange allows up to 7 days per
        /// request), all pages.
        /// </summary>
        public BybitOrder[] GetOrdersHistory(BybitCategory category, DateTime from, DateTime to, BybitOrderFilter? filter, CancellationToken token, ref string error)
        {
            error = null;
            return GetAllPages<BybitOrder>("/v5/order/history", b =>
                {
                    b.AddOrUpdateParameter("category", category.GetEnumMember())
                        .AddOrUpdateParameter("startTime", from.FromUtcDateTimeToUnixMilliseconds())
                        .AddOrUpdateParameter("endTime", to.FromUtcDateTimeToUnixMilliseconds())
                        .AddOrUpdateParameter("limit", 50L);
                    if (filter.HasValue)
                        b.AddOrUpdateParameter("orderFilter", filter.Value.GetEnumMember());
                },
                () => rateLimits.OrdersHistory.WaitMyTurn(category, token), token, ref error);
        }

        public BybitExecution[] GetUserTrades(BybitSymbol symbol, DateTime from, DateTime to, CancellationToken token, ref string error) =>
            GetUserTrades(symbol.Category, symbol.BybitSymbolId, from, to, token, ref error);

        public BybitExecution[] GetUserTrades(BybitCategory category, DateTime from, DateTime to, CancellationToken token, ref string error) =>
            GetUserTrades(category, null, from, to, token, ref error);

        private BybitExecution[] GetUserTrades(BybitCategory category, string symbolId, DateTime from, DateTime to, CancellationToken token, ref string error)
        {
            error = null;
            return GetAllPages<BybitExecution>("/v5/execution/list", b =>
                {
                    b.AddOrUpdateParameter("category", category.GetEnumMember())
                        .AddOrUpdateParameter("startTime", from.FromUtcDateTimeToUnixMilliseconds())
                        .AddOrUpdateParameter("endTime", to.FromUtcDateTimeToUnixMilliseconds())
                        .AddOrUpdateParameter("limit", 100L);
                    if (!string.IsNullOrEmpty(symbolId))
                        b.AddOrUpdateParameter("symbol", symbolId);
                },
                () => rateLimits.UserTrades.WaitMyTurn(category, token), token, ref error);
        }

        public BybitPlaceOrderResponse SendPlaceOrderRequest(BybitPlaceOrderRequest request, CancellationToken token, ref string error)
        {
            return SendTradingRequest(ORDER_CREATE, request, token, out error);
        }

        public BybitPlaceOrderResponse SendModifyOrderRequest(BybitModifyOrderRequest request, CancellationToken token, out string error)
        {
            return SendTradingRequest(ORDER_AMEND, request, token, out error);
        }

        public BybitPlaceOrderResponse SendCancelOrderRequest(BybitCancelOrderRequest request, CancellationToken token, out string error)
        {
            return SendTradingRequest(ORDER_CANCEL, request, token, out error);
        }

        /// <summary>
        /// Cancels every open order of the category, or of one symbol when given.
        /// </summary>
        public bool SendCancelAllOrdersRequest(BybitCategory category, string symbol, CancellationToken token, out string error)
        {
            var response = SendSignedPost("/v5/order/cancel-all", b =>
            {
                b.AddOrUpdateParameter("category", category.GetEnumMember());
                if (!string.IsNullOrEmpty(symbol))
                    b.AddOrUpdateParameter("symbol", symbol);
            }, token);

            error = ErrorOf(response);
            return response.IsSuccess;
        }

        /// <summary>
        /// Sends one order operation over the trading stream and waits for its reply, matched by
        /// the request id.
        /// </summary>
        private BybitPlaceOrderResponse SendTradingRequest(string operation, object order, CancellationToken token, out string error)
        {
            var request = new BybitWebSocketRequest
            {
                Op = operation,
                Header = new BybitWebSocketHeader { Timestamp = GetTimestamp(), RecvWindow = WEBSOCKET_RECV_WINDOW },
                Args = [order]
            };

            var response = tradingWebSocketManager.SendRequest(Settings.ApiKey, request, token) as BybitWebSocketResponse<BybitPlaceOrderResponse>;

            if (response is null)
            {
                error = token.IsCancellationRequested ? null : $"[{operation}] No response.";
                return null;
            }

            error = response.IsSuccess ? null : response.FormattedError;
            return response.Data;
        }

        #endregion

        #region Signed requests

        private T[] GetAllPages<T>(string endpoint, Action<BybitPrivateRequestBuilder> fill, Action waitMyTurn, CancellationToken token, ref string error)
        {
            var items = new List<T>();
            string cursor = null;

            do
            {
                waitMyTurn();

                var pageCursor = cursor;
                var response = SendSignedGet<BybitRestListPaginationResponse<T>>(endpoint, b =>
                {
                    fill(b);
                    if (!string.IsNullOrEmpty(pageCursor))
                        b.AddOrUpdateParameter("cursor", pageCursor);
                }, token);

                if (!response.IsSuccess)
                {
                    error = ErrorOf(response);
                    break;
                }

                if (response.Result?.List != null)
                    items.AddRange(response.Result.List);

                cursor = response.Result?.Cursor;
            }
            while (!string.IsNullOrEmpty(cursor) && !token.IsCancellationRequested);

            return items.ToArray();
        }

        private BybitRestResponseWithResult<T> SendSignedGet<T>(string endpoint, Action<BybitPrivateRequestBuilder> fill, CancellationToken token)
        {
            using var builder = new BybitPrivateRequestBuilder(Settings.Rest + endpoint, Settings.ApiKey, Settings.SecretKey);
            fill?.Invoke(builder);

            return SendRestRequest<BybitRestResponseWithResult<T>>(() =>
            {
                var message = new HttpRequestMessage(HttpMethod.Get, builder.UrlAndQuery);
                AddSignatureHeaders(message, builder, HttpMethod.Get);
                return signedHttpClient.SendAsync(message, HttpCompletionOption.ResponseHeadersRead, token).Result;
            }, token, out _, false);
        }

        private BybitRestResponseWithResult<object> SendSignedPost(string endpoint, Action<BybitPrivateRequestBuilder> fill, CancellationToken token)
        {
            using var builder = new BybitPrivateRequestBuilder(Settings.Rest + endpoint, Settings.ApiKey, Settings.SecretKey);
            fill?.Invoke(builder);

            return SendRestRequest<BybitRestResponseWithResult<object>>(() =>
            {
                var message = new HttpRequestMessage(HttpMethod.Post, builder.Url)
                {
                    Content = builder.BuildHttpContent()
                };
                AddSignatureHeaders(message, builder, HttpMethod.Post);
                return signedHttpClient.SendAsync(message, HttpCompletionOption.ResponseHeadersRead, token).Result;
            }, token, out _, false);
        }

        private void AddSignatureHeaders(HttpRequestMessage message, BybitPrivateRequestBuilder builder, HttpMethod method)
        {
            var timestamp = GetTimestamp();

            message.Headers.Add("X-BAPI-API-KEY", Settings.ApiKey);
            message.Headers.Add("X-BAPI-TIMESTAMP", timestamp.ToString());
            message.Headers.Add("X-BAPI-RECV-WINDOW", builder.RecvWindow.ToString());
            message.Headers.Add("X-BAPI-SIGN", builder.GenerateSign(timestamp, method));
        }

        private static string ErrorOf(BybitRestResponse response)
        {
            return NullIfEmpty(response.FormattedError);
        }

        private static string NullIfEmpty(string text) => string.IsNullOrEmpty(text) ? null : text;

        #endregion
    }
}
