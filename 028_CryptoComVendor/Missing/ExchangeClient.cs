using CryptoComVendor.Api.Connection;
using CryptoComVendor.Api.Constants;
using CryptoComVendor.API.Common;
using CryptoComVendor.API.Connection;
using CryptoComVendor.API.Entities;
using CryptoComVendor.Protocol.V2;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using 넌;

namespace 냶
{
    /// <summary>
    /// The exchange client of the trading vendor CryptoComTradingVendor (written from its calls): the account, orders, positions,
    /// trades and order history through the market's signed REST calls (PrivateApi), and the user stream: a
    /// CryptoComWebsocket on the settings' user address, authorised with a SignedRequest (HMAC of method + id + key +
    /// nonce, EncryptionUtils) and subscribed to the user.order, user.trade, user.balance and user.positions
    /// channels, whose pushes go to the handlers the vendor adds.
    /// </summary>
    internal class CryptoComExchangeClient
    {
        private static readonly JsonSerializer serializer = JsonSerializer.Create(new JsonSerializerSettings { NullValueHandling = NullValueHandling.Ignore });
        private readonly PrivateApi api;
        private CryptoComWebsocket socket;
        private (long id, TaskCompletionSource<JObject> answer) reply;
        private Action<ExchangeAccountBalance> accountUpdated;
        private Action<ExchangeOrder> orderUpdated;
        private Action<ExchangeTrade> tradeReceived;
        private Action<ExchangePosition> positionUpdated;

        public CryptoComExchangeClient(PrivateApi api) => this.api = api;

        internal PublicApi Api => api;

        /// <summary>Opens and authorises the user stream and subscribes its channels (none where no user address is set).</summary>
        internal bool Connect(CancellationToken token, out string error)
        {
            error = null;
            if (string.IsNullOrEmpty(api.Settings.UserWebsocketUrl))
                return true;
            socket = new CryptoComWebsocket(api.Settings.UserWebsocketUrl);
            socket.OnMessage += OnMessage;
            if (!socket.Connect(token, out error))
                return false;
            var auth = new SignedRequest { Method = CryptoComWSMethods.AuthMethodName, ApiKey = api.ApiKey };
            auth.Sig = EncryptionUtils.SignHmacSHA256(api.Secret, auth.Method + auth.Id + api.ApiKey + auth.Nonce);
            // The channels are asked for once authorised, and Connect ends once they are on, so no push is missed.
            var subscribe = new WsRequest<WsParams>
            {
                Method = CryptoComWSMethods.WsSubscribeMethodName,
                Params = new WsParams { Channels = UserChannels },
            };
            return Request(auth, auth.Id, token, out error) && Request(subscribe, subscribe.Id, token, out error);
        }

        /// <summary>Sends a request on the user stream and waits for its answer (by id); false with its message if refused.</summary>
        private bool Request(object request, long id, CancellationToken token, out string error)
        {
            error = null;
            reply = (id, new TaskCompletionSource<JObject>());
            socket.Send(JsonConvert.SerializeObject(request, new JsonSerializerSettings { NullValueHandling = NullValueHandling.Ignore }));
            if (!reply.answer.Task.Wait(TimeSpan.FromSeconds(60), token))
                return false;
            var answer = reply.answer.Task.Result;
            if ((int?)answer["code"] == 0)
                return true;
            error = (string)answer["message"];
            return false;
        }

        internal void Disconnect() => socket?.Close();

        /// <summary>The user channels the stream subscribes.</summary>
        protected virtual string[] UserChannels => [CryptoComWSChannels.UserOrder, CryptoComWSChannels.UserTrade, CryptoComWSChannels.UserBalance, CryptoComWSChannels.UserPositions];

        /// <summary>A push of another user channel.</summary>
        protected virtual void OnChannel(string channel, JArray data) { }

        private void OnMessage(string method, JObject message)
        {
            if ((long?)message["id"] == reply.id)
                reply.answer.TrySetResult(message);
            if (method != CryptoComWSMethods.WsSubscribeMethodName || message["result"] is not JObject result || result["data"] is not JArray data)
                return;
            switch ((string)result["channel"])
            {
                case CryptoComWSChannels.UserOrder:
                    foreach (var order in data.ToObject<ExchangeOrder[]>())
                        orderUpdated?.Invoke(order);
                    break;
                case CryptoComWSChannels.UserTrade:
                    foreach (var trade in data.ToObject<ExchangeTrade[]>())
                        tradeReceived?.Invoke(trade);
                    break;
                case CryptoComWSChannels.UserBalance:
                    foreach (var account in data.ToObject<ExchangeAccountBalance[]>())
                        accountUpdated?.Invoke(account);
                    break;
                case CryptoComWSChannels.UserPositions:
                    foreach (var position in data.ToObject<ExchangePosition[]>())
                        positionUpdated?.Invoke(position);
                    break;
                default:
                    OnChannel((string)result["channel"], data);
                    break;
            }
        }

        internal void 낿(Action<ExchangeAccountBalance> handler) => accountUpdated += handler;
        internal void 낿(Action<ExchangeOrder> handler) => orderUpdated += handler;
        internal void 낿(Action<ExchangeTrade> handler) => tradeReceived += handler;
        internal void 낿(Action<ExchangePosition> handler) => positionUpdated += handler;
        internal void 낒(Action<ExchangeAccountBalance> handler) => accountUpdated -= handler;
        internal void 낒(Action<ExchangeOrder> handler) => orderUpdated -= handler;
        internal void 낒(Action<ExchangeTrade> handler) => tradeReceived -= handler;
        internal void 낒(Action<ExchangePosition> handler) => positionUpdated -= handler;

        /// <summary>The account's balances (private/get-account-summary).</summary>
        internal ExchangeAccountBalance[] 낒(CancellationToken token, out string error) =>
            Items(Call<AccountList>(CryptoComWSMethods.AccountRequestMethod, new { }, token), r => r.Accounts, out error);

        /// <summary>The open orders (private/get-open-orders).</summary>
        internal ExchangeOrder[] 낭(CancellationToken token, out string error) =>
            Items(Call<CryptoComRestResponse<ExchangeOrder>>(CryptoComWSMethods.OpenOrdersRequestMethod, new { }, token), r => r.OrderList, out error);

        /// <summary>The positions (private/get-positions).</summary>
        internal ExchangePosition[] 넌(CancellationToken token, out string error) =>
            Items(Call<CryptoComVendor.API.Objects.Common.CryptoComResponseData<ExchangePosition[]>>(CryptoComWSMethods.GetPositionsRequestMethod, new { }, token), r => r.Data, out error);

        /// <summary>A page of the user's trades in [from, to) (ms), newest first (private/get-trades, one a second).</summary>
        internal ExchangeTrade[] 낿(long from, long to, int pageSize, CancellationToken token, out string error)
        {
            RateLimits.GetDerivativeUserTrades.Wait();
            return Items(Call<UserTradesResponse<ExchangeTrade>>(CryptoComWSMethods.Trades_GetMethodName, new { start_time = from, end_time = to, page_size = pageSize }, token), r => r.TradesList, out error);
        }

        /// <summary>A page of the order history in [from, to) (ms), newest first (private/get-order-history, one a second).</summary>
        internal ExchangeOrder[] 낒(long from, long to, int pageSize, CancellationToken token, out string error)
        {
            RateLimits.GetDerivativeOrdersHistory.Wait();
            return Items(Call<CryptoComRestResponse<ExchangeOrder>>(CryptoComWSMethods.OrderHistoryRequestMethod, new { start_time = from, end_time = to, page_size = pageSize }, token), r => r.OrderList, out error);
        }

        /// <summary>The symbol's tickers (public REST).</summary>
        internal CryptoComTicker[] 낒(ITradingInstrument symbol, CancellationToken token, out string error)
        {
            error = null;
            return api.GetTickers(symbol.Id, token).ToObject<CryptoComTicker[]>();
        }

        internal OrderResult 낿(NewOrderRequest request, CancellationToken token) => Order(CryptoComWSMethods.Order_CreateMethodName, request.Request, token);

        internal OrderResult 낿(CancelOrderParameters request, CancellationToken token) => Order(CryptoComWSMethods.Order_CancelMethodName, request, token);

        internal OrderResult 낿(ClosePositionRequest request, CancellationToken token) => Order(CryptoComWSMethods.ClosePositionMethod, request, token);

        protected OrderResult Order(string method, object request, CancellationToken token)
        {
            var reply = Call<OrderResult>(method, request, token);
            var result = reply.Result ?? new OrderResult();
            if (!reply.IsSuccess)
                result.Message = reply.Message ?? reply.Code.ToString();
            return result;
        }

        protected ApiResult<T> Call<T>(string method, object parameters, CancellationToken token)
        {
            try
            {
                return api.Post(method, JObject.FromObject(parameters, serializer), token).ToObject<ApiResult<T>>();
            }
            catch (Exception ex)
            {
                return new ApiResult<T> { Message = ex.GetBaseException().Message };
            }
        }

        protected static TItem[] Items<T, TItem>(ApiResult<T> reply, Func<T, TItem[]> items, out string error)
        {
            error = reply.IsSuccess ? null : reply.Message ?? reply.Code.ToString();
            return reply.Result is T result ? items(result) ?? [] : [];
        }
    }
}
