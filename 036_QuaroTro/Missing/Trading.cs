// The trading side's absent types, written from their callers in QuavaBexIntegration and RabbitLinkerWs. The part
// holds one exchange API under two generations of names (QuavaBex*, Rabbit*); where a name's
// type stands in the part under another name, it is joined here by an alias rather than written twice.
global using CryptoIntegration = QuaroTro.Connection.QuavaBexMarketDataVendor;
global using QuavaBexMarket = 냂.MarketInfo;
global using RabbitSymbol = 냂.MarketInfo;
// A market's best bid and ask (the quote QuavaBexSymbolSubscription keeps from the market statistics) is the part's
// BestQuote.
global using QuavaBexQuote = 냂.BestQuote;
global using TradingPlatform.BusinessLayer.Utils;
global using MarketInfo = 냂.MarketInfo;
global using QuavaBexConverters = 냂.Converter;
global using QuavaBexConverter = 냂.Converter;
global using QuavaBexPrivateDataBase = 냂.AccountProfile;
global using IQuavaBexTimedResponse = 냂.ITimedItem;
global using IRabbitTimeItem = 냂.ITimedItem;
global using QuavaBexOpenOrder = QuaroTro.API.Trading.QuavaBexOrder;
global using QuavaBexOrderData = QuaroTro.API.Trading.QuavaBexOrder;
global using RabbitOrder = QuaroTro.API.Trading.QuavaBexOrder;
global using QuavaBexOpenPosition = QuaroTro.API.Models.QuavaBexPosition;
global using QuavaBexPositionData = QuaroTro.API.Models.QuavaBexPosition;
global using RabbitFill = QuaroTro.API.QuavaBexFillData;
global using RabbitBalanceHistory = QuaroTro.API.QuavaBexWalletOperation;
global using QuavaBexBalanceHistoryItem = QuaroTro.API.QuavaBexWalletOperation;
global using RabbitProfile = QuaroTro.API.QuavaBexAccount;
global using QuavaBexPlaceOrderRequestInfo = QuaroTro.API.Infrastructure.PlaceOrderInfo;
global using RabbitPlaceOrder = QuaroTro.API.Infrastructure.PlaceOrderInfo;
global using CancelOrderRequestInfo = QuaroTro.API.Infrastructure.CancelOrderInfo;
global using RabbitCancelOrder = QuaroTro.API.Infrastructure.CancelOrderInfo;
global using ModifyOrderRequestInfo = QuaroTro.API.Infrastructure.AmendOrderInfo;
global using RabbitModifyOrder = QuaroTro.API.Infrastructure.AmendOrderInfo;
global using RabbitLinker = QuaroTro.VendorScaffolding.Credentials.VendorCredentials;
global using RabbitWsRequest = QuaroTro.API.Messages.SubscriptionRequest;
global using RabbitWsSubscribe = QuaroTro.API.Messages.ChannelPayload;
global using QuavaBexIntegationBalanceCalculator = 냂.QuavaBexBalanceCalculator;
// The private stream's raw-message handler is the part's stream delegate (IVendorWSInterface.cs).
global using RawMessageHandler = 냂.JsonMessageHandler;
using System.Text.Json;
using QuaroTro.API.Infrastructure;
using QuaroTro.API.Messages;
using QuaroTro.API.RequestBuilders;
using TradingPlatform.BusinessLayer;

namespace QuaroTro.API
{
    /// <summary>What the balance calculator asks of the trading vendor.</summary>
    internal interface IPlatformDependentVendorIntegration
    {
        double? GetBalance(string accountId, string assetId);
        double? GetLeverage(string accountId, string marketSymbolId);
    }

    /// <summary>One profile (trading account) as the exchange sends it, with the merges the integration applies to an
    /// update of it (the part's AccountProfile merges).</summary>
    internal class QuavaBexAccount : QuavaBexPrivateData
    {
        internal bool UpdateOnMessage(QuavaBexAccount update) => UpdateBalance(update) | UpdateMargin(update);

        internal bool UpdateLeverageOnMessage(QuavaBexAccount update) => UpdateLeverage(update, out _);

        /// <summary>The increases of balance per market. The profile holds one USD balance and no per-market balances,
        /// so none is reported.</summary>
        internal bool GetBalanceDifference(QuavaBexAccount update, out IDictionary<string, double> increments)
        {
            increments = null;
            return false;
        }
    }

    internal class RabbitResponse<T> : ApiResponse<T> { }

    internal class RabbitWsMessage<T> : PublicationData<T> { }

    internal delegate void OnOrderCallback(RabbitOrder order);
    internal delegate void OnPositionCallback(QuavaBexOpenPosition position);
    internal delegate void OnProfileCallback(RabbitProfile profile);
    internal delegate void OnTradeCallback(RabbitFill fill);

    /// <summary>The hidden routes, parameter and channel names of the private API: markers.</summary>
    internal static class RabbitStrings
    {
        internal static string ProfileEndpoint() => "{ProfileEndpoint}";
        internal static string LeverageEndpoint() => "{LeverageEndpoint}";
        internal static string OrdersEndpoint() => "{OrdersEndpoint}";
        internal static string CancelAllEndpoint() => "{CancelAllEndpoint}";
        internal static string FillsEndpoint() => "{FillsEndpoint}";
        internal static string BalanceOperationsEndpoint() => "{BalanceOperationsEndpoint}";
        internal static string SymbolParameter() => "{SymbolParameter}";
        internal static string LeverageParameter() => "{LeverageParameter}";
        internal static string PriceParameter() => "{PriceParameter}";
        internal static string TriggerPriceParameter() => "{TriggerPriceParameter}";
        internal static string SideParameter() => "{SideParameter}";
        internal static string TimeInForceParameter() => "{TimeInForceParameter}";
        internal static string OrderTypeParameter() => "{OrderTypeParameter}";
        internal static string SizeParameter() => "{SizeParameter}";
        internal static string SizePercentParameter() => "{SizePercentParameter}";
        internal static string ClientOrderIdParameter() => "{ClientOrderIdParameter}";
        internal static string OrderIdParameter() => "{OrderIdParameter}";
        internal static string StartTimeParameter() => "{StartTimeParameter}";
        internal static string EndTimeParameter() => "{EndTimeParameter}";
        internal static string LimitParameter() => "{LimitParameter}";
        internal static string PageParameter() => "{PageParameter}";
        internal static string OperationTypesParameter() => "{OperationTypesParameter}";
        internal static string AccountChannel() => "{AccountChannel}";
        internal static string ChannelSeparator() => "{ChannelSeparator}";
        // a marker in a media type's form (the request content takes no other)
        internal static string JsonMediaType() => "marker/JsonMediaType";
    }

    /// <summary>A signed private request: the part's QuavaBexPrivateRequestBuilder under the linker's names.</summary>
    internal class RabbitLinkerRequest : QuavaBexPrivateRequestBuilder
    {
        internal RabbitLinkerRequest(string rest, string endpoint, HttpMethod method, string secret) : base(rest, endpoint, method, secret) { }

        internal RabbitLinkerRequest AddParameter(string key, string value) { AddOrUpdateParameter(key, value); return this; }
        internal RabbitLinkerRequest AddParameter(string key, double value) { AddOrUpdateParameter(key, value); return this; }
        internal RabbitLinkerRequest AddParameter(string key, long value) { AddOrUpdateParameter(key, value); return this; }
        internal string Sign(long expiration) => GenerateSignature(expiration);
        internal IDictionary<string, object> GetParameters(bool keepMethodAndPath) => GetParametersCopy(keepMethodAndPath);
    }

    /// <summary>The private stream: the part's WebSocketApiClient, authorised with the private token; each push is
    /// handed on under the channel it was subscribed for, a subscription's first (snapshot) reply marked to ignore.</summary>
    internal class RabbitWebSocket : WebSocketApiClient
    {
        internal event RawMessageHandler OnRawMessage;

        internal event ConnectionErrorHandler OnError { add => ErrorOccurred += value; remove => ErrorOccurred -= value; }

        internal RabbitWebSocket(string url) : base(url) =>
            DataReceived += (ref JsonElement data, string channel, string subscriber, bool isSnapshot) => OnRawMessage?.Invoke(ref data, data.GetRawText(), subscriber, isSnapshot);

        internal bool Authenticate(string token, CancellationToken cancellation, out string error) => Authorize(token, cancellation, out error);

        internal void Send(SubscriptionRequest request, string channel, CancellationToken token) => Subscribe(request, channel, token);
    }

    /// <summary>The REST half of the private linker: its state, its JSON options and the call of one request.</summary>
    internal abstract class RabbitLinkerBase
    {
        // The order and fill models keep their times in fields.
        protected static readonly JsonSerializerOptions SerializerOptions = new() { IncludeFields = true };
        private readonly RabbitLinker linker;
        private bool connected;

        protected RabbitLinkerBase(RabbitLinker linker) => this.linker = linker;

        internal virtual bool IsConnected => connected;

        internal virtual bool Connect(CancellationToken token, out string error)
        {
            error = null;
            return connected = !token.IsCancellationRequested;
        }

        internal virtual void Disconnect() => connected = false;

        protected void HandleError(string error) => Core.Instance.Loggers.Log(error, LoggingLevel.Error, linker.ConnectionName);

        /// <summary>Sends and reads the answer; a failure to send or read, or (with statusIsError) a refused status
        /// without an error of its own, becomes the answer's error.</summary>
        protected T Execute<T>(Func<HttpResponseMessage> send, CancellationToken token, bool statusIsError) where T : ApiResponse, new()
        {
            try
            {
                using var response = send();
                var body = response.Content.ReadAsStringAsync(token).Result;
                var result = string.IsNullOrEmpty(body) ? new T() : JsonSerializer.Deserialize<T>(body, SerializerOptions);
                if (statusIsError && !response.IsSuccessStatusCode && string.IsNullOrEmpty(result.Error))
                    result.Error = response.ReasonPhrase;
                return result;
            }
            catch (Exception ex)
            {
                return new T { Error = ex.GetBaseException().Message };
            }
        }
    }

    /// <summary>A subscription of the integration to one kind of the private stream's events.</summary>
    internal abstract record QuavaBexChannel
    {
        internal abstract void Attach(RabbitLinkerWs linker, bool attach);
    }

    internal record QuavaBexAccountsChannel(OnProfileCallback Handler) : QuavaBexChannel
    {
        internal override void Attach(RabbitLinkerWs linker, bool attach) { if (attach) linker.OnProfile += Handler; else linker.OnProfile -= Handler; }
    }

    internal record QuavaBexPositionsChannel(OnPositionCallback Handler) : QuavaBexChannel
    {
        internal override void Attach(RabbitLinkerWs linker, bool attach) { if (attach) linker.OnPosition += Handler; else linker.OnPosition -= Handler; }
    }

    internal record QuavaBexOrdersChannel(OnOrderCallback Handler) : QuavaBexChannel
    {
        internal override void Attach(RabbitLinkerWs linker, bool attach) { if (attach) linker.OnOrder += Handler; else linker.OnOrder -= Handler; }
    }

    internal record QuavaBexTradesChannel(OnTradeCallback Handler) : QuavaBexChannel
    {
        internal override void Attach(RabbitLinkerWs linker, bool attach) { if (attach) linker.OnTrade += Handler; else linker.OnTrade -= Handler; }
    }

    /// <summary>The integration's exchange service: the market-data client with the private linker (RabbitLinkerWs)
    /// beside it, connected and disconnected with it.</summary>
    internal class QuavaBexService : QuavaBexClient
    {
        private readonly RabbitLinkerWs linker;

        internal QuavaBexService(RabbitLinker credentials) : base(credentials) => linker = new RabbitLinkerWs(credentials);

        /// <summary>A failure to open either socket (the part's client gives up on an open after 10 s by cancelling)
        /// becomes the connect's error.</summary>
        internal override bool Connect(CancellationToken token, out string error)
        {
            try
            {
                return base.Connect(token, out error) && linker.Connect(token, out error);
            }
            catch (Exception ex)
            {
                error = ex.GetBaseException().Message;
                return false;
            }
        }

        internal override void Disconnect()
        {
            linker.Disconnect();
            base.Disconnect();
        }

        internal RabbitProfile[] GetVendorData(CancellationToken token, out string error) => linker.GetProfile(token, out error);
        internal void SubscribeToWebSocketChannel(QuavaBexChannel channel) => channel.Attach(linker, true);
        internal void UnsubscribeFromWebSocketChannel(QuavaBexChannel channel) => channel.Attach(linker, false);
        internal void SubscribeToAccountDataChannel(long profileId, CancellationToken token) => linker.SubscribeAccount(profileId, token);
        internal RabbitOrder PlaceOrder(RabbitPlaceOrder order, CancellationToken token, out string error) => linker.PlaceOrder(order, token, out error);
        internal RabbitOrder CancelOrder(RabbitCancelOrder order, CancellationToken token, out string error) => linker.CancelOrder(order, token, out error);
        internal RabbitOrder ModifyOrder(RabbitModifyOrder order, CancellationToken token, out string error) => linker.ModifyOrder(order, token, out error);
        internal bool CancelAllOrdersOnAllAccounts(CancellationToken token, out string error) => linker.CancelAllOrders(token, out error);
        internal RabbitProfile[] ChangeInitialLeverage(QuavaBexMarket market, double leverage, CancellationToken token, out string error) => linker.SetLeverage(market, leverage, token, out error);

        internal RabbitFill[] GetTrades(QuavaBexMarket market, DateTime from, DateTime to, CancellationToken token, out string error, Action<float> progress) =>
            linker.GetFills(market, from, to, token, out error, progress);

        internal RabbitFill[] GetTrades(DateTime from, DateTime to, CancellationToken token, out string error, Action<float> progress) =>
            linker.GetFills(from, to, token, out error, progress);

        internal RabbitOrder[] GetOrdersHistory(DateTime from, DateTime to, CancellationToken token, out string error, Action<float> progress) =>
            linker.GetOrdersHistory(from, to, token, out error, progress);

        internal RabbitBalanceHistory[] GetBalanceHistory(RabbitBalanceHistoryType type, DateTime from, DateTime to, CancellationToken token, out string error, Action<float> progress) =>
            linker.GetBalanceHistory(type, from, to, token, out error, progress);
    }
}
