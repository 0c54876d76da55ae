global using CryptoComPlaceOrderRequest = 넌.CreateOrderRequest;
global using CryptoSymbolInfo = CryptoComVendor.Protocol.V2.ExchangeSymbol;
global using CryptoComCancelOrderRequest = CryptoComVendor.API.Entities.ClosePositionInfo;
global using ComplexBalanceItem = 냶.ExchangeAccountBalance;
global using OrderItemBase = 냶.ITradingOrder;
global using UserOrderItem = 냶.ExchangeOrder;
global using UserTradeItem = 냶.ExchangeTrade;
using Clients;
using CryptoComVendor.Api.Connection;
using CryptoComVendor.Api.Constants;
using CryptoComVendor.API;
using CryptoComVendor.API.Common;
using CryptoComVendor.API.Requests;
using CryptoComVendor.Entity;
using CryptoComVendor.Integration.Connectors;
using CryptoComVendor.Protocol.V2;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using 넌;
using 냶;

namespace CryptoComVendor.Entity
{
    /// <summary>A balance of the account summary (spot or margin), as the multi-account connector reads it.</summary>
    internal interface ICryptoComAccount
    {
        string Currency { get; }
    }

    /// <summary>A margin order (private/margin/*, user.margin.order); the connector marks it apart from spot orders.</summary>
    internal class MarginUserOrderItem : ExchangeOrder { }

    /// <summary>A margin trade (private/margin/get-trades, user.margin.trade).</summary>
    internal class CryptoComMarginTransfer : ExchangeTrade { }

    /// <summary>What the connector hands an order update to (the trading vendor's open-order book).</summary>
    internal interface IOrderUpdatesHandler
    {
        void HandleOrderUpdate(OrderItemBase order);
    }

    /// <summary>A vendor that tells the available balance of an asset and when the balances change (the balance
    /// calculator's provider IBalancesProvider, as the trading vendor is).</summary>
    internal interface ICryptoAssetManagement : 냶.IBalancesProvider
    {
        event Action BalancesUpdated;
        bool TryGetCryptoBalance(string assetId, out double balance);

        void 냶.IBalancesProvider.낿(Action handler) => BalancesUpdated += handler;
        void 냶.IBalancesProvider.낒(Action handler) => BalancesUpdated -= handler;
        bool 냶.IBalancesProvider.낿(string currency, out double available) => TryGetCryptoBalance(currency, out available);
    }
}

namespace CryptoComVendor
{
    /// <summary>The connector's texts: not in the repository and not guessed, each a marker of its own name.</summary>
    internal static class LocalizationKeys
    {
        internal const string ProcessErrorEmptyAccounts = "{ProcessErrorEmptyAccounts}";
        internal const string ProcessErrorEmptyMarginAccounts = "{ProcessErrorEmptyMarginAccounts}";
        internal const string CancellationIsWaitingForAnswerFromThePlatform = "{CancellationIsWaitingForAnswerFromThePlatform}";
        internal const string OperationFailed = "{OperationFailed}";
        internal const string MarginOrder = "{MarginOrder}";
        internal const string SpotOrder = "{SpotOrder}";
        internal const string OrderKindContext = "{OrderKindContext}";
    }

    /// <summary>The connector's names: the account and order settings the rest of the part uses, the cross-rate currencies.</summary>
    internal static class CryptoComConstants
    {
        internal static string AccountId => VendorStrings.AccountName();
        internal const string MultiAccountRuleName = "{MultiAccountRuleName}";
        internal static string PostOnlyParameter => a.o.냺();
        internal static string TradeModeParameter => a.o.냍();
        internal const string BtcCurrency = "BTC";
        internal const string UsdCurrency = "USD";
        internal const string UsdtCurrency = "USDT";
    }

    /// <summary>The connector's conversions: the part's CryptoComConverters.</summary>
    internal static class CryptoComConverter
    {
        internal static API.Enums.CryptoComSide Convert(Side side) => side.ToCryptoComSide();
        internal static API.Enums.CryptoComTimeInForce Convert(TimeInForce timeInForce) => timeInForce.ToCryptoComTimeInForce();
        internal static string Convert(double value) => value.ToInvariantString();
    }
}

namespace CryptoComVendor.API
{
    /// <summary>
    /// The spot account's client of the multi-account connector: the exchange client's signed calls and user stream
    /// (user.order, user.trade, user.balance; with margin also user.margin.*), under the connector's names.
    /// </summary>
    internal class CryptoComClient : CryptoComExchangeClient
    {
        private readonly bool margin;

        public CryptoComClient(PrivateApi api, bool supportMarginTrading) : base(api) => margin = supportMarginTrading;

        internal event Action<ComplexBalanceItem> BalanceUpdated { add => 낿(value); remove => 낒(value); }
        internal event Action<UserOrderItem> UserOrderUpdated { add => 낿(value); remove => 낒(value); }
        internal event Action<UserTradeItem> UserTradeUpdated { add => 낿(value); remove => 낒(value); }
        internal event Action<ComplexBalanceItem> MarginBalanceUpdated;
        internal event Action<MarginUserOrderItem> MarginUserOrderUpdated;
        internal event Action<CryptoComMarginTransfer> MarginUserTradeUpdated;

        protected override string[] UserChannels => margin
            ? [CryptoComWSChannels.UserOrder, CryptoComWSChannels.UserTrade, CryptoComWSChannels.UserBalance,
               CryptoComWSChannels.AccountMarginOrdersUpdate, CryptoComWSChannels.AccountMarginTradesUpdate, CryptoComWSChannels.AccountMarginBalanceUpdate]
            : [CryptoComWSChannels.UserOrder, CryptoComWSChannels.UserTrade, CryptoComWSChannels.UserBalance];

        protected override void OnChannel(string channel, JArray data)
        {
            if (channel == CryptoComWSChannels.AccountMarginBalanceUpdate)
                foreach (var balance in data.ToObject<ComplexBalanceItem[]>())
                    MarginBalanceUpdated?.Invoke(balance);
            else if (channel == CryptoComWSChannels.AccountMarginOrdersUpdate)
                foreach (var order in data.ToObject<MarginUserOrderItem[]>())
                    MarginUserOrderUpdated?.Invoke(order);
            else if (channel == CryptoComWSChannels.AccountMarginTradesUpdate)
                foreach (var trade in data.ToObject<CryptoComMarginTransfer[]>())
                    MarginUserTradeUpdated?.Invoke(trade);
        }

        internal AccountList GetAccounts(CancellationToken token, out string error) => Accounts(CryptoComWSMethods.AccountRequestMethod, token, out error);
        internal AccountList GetMarginAccounts(CancellationToken token, out string error) => Accounts(CryptoComWSMethods.AccountMarginRequestMethod, token, out error);

        private AccountList Accounts(string method, CancellationToken token, out string error)
        {
            var reply = Call<AccountList>(method, new { }, token);
            error = reply.IsSuccess ? null : reply.Message ?? reply.Code.ToString();
            return reply.Result ?? new AccountList();
        }

        internal UserOrderItem[] GetOpenOrders(CancellationToken token, out string error) => Orders<UserOrderItem>(CryptoComWSMethods.OpenOrdersRequestMethod, new { }, token, out error);
        internal MarginUserOrderItem[] GetOpenMarginOrders(CancellationToken token, out string error) => Orders<MarginUserOrderItem>(CryptoComWSMethods.MarginOpenOrdersRequestMethod, new { }, token, out error);

        internal OrderResult PlaceOrder(CryptoComPlaceOrderRequest request, CancellationToken token) =>
            Order(request.IsMarginTradingRequest ? CryptoComWSMethods.MarginOrder_CreateMethodName : CryptoComWSMethods.Order_CreateMethodName, request, token);

        internal OrderResult CancelOrder(CryptoComCancelOrderRequest request, CancellationToken token) =>
            Order(request.IsMarginTradingRequest ? CryptoComWSMethods.MarginOrder_CancelMethodName : CryptoComWSMethods.Order_CancelMethodName, request, token);

        /// <summary>The user's trades in [from, to) (one a second).</summary>
        internal UserTradeItem[] GetUserTrades(DateTime from, DateTime to, CancellationToken token, out string error)
        {
            RateLimits.GetSpotUserTrades.Wait();
            return Trades<UserTradeItem>(CryptoComWSMethods.Trades_GetMethodName, from, to, token, out error);
        }

        internal CryptoComMarginTransfer[] GetMarginTrades(DateTime from, DateTime to, CancellationToken token, out string error)
        {
            RateLimits.GetMarginUserTrades.Wait();
            return Trades<CryptoComMarginTransfer>(CryptoComWSMethods.MarginTrades_GetMethodName, from, to, token, out error);
        }

        /// <summary>The orders in [from, to) that left the book (one a second).</summary>
        internal UserOrderItem[] GetOrdersHistory(DateTime from, DateTime to, CancellationToken token, out string error)
        {
            RateLimits.GetSpotOrdersHistory.Wait();
            return Orders<UserOrderItem>(CryptoComWSMethods.OrderHistoryRequestMethod, Range(from, to), token, out error);
        }

        internal MarginUserOrderItem[] GetMarginOrdersHistory(DateTime from, DateTime to, CancellationToken token, out string error)
        {
            RateLimits.GetMarginOrdersHistory.Wait();
            return Orders<MarginUserOrderItem>(CryptoComWSMethods.MarginOrderHistoryRequestMethod, Range(from, to), token, out error);
        }

        /// <summary>The tickers of all instruments (public REST).</summary>
        internal CryptoComTicker[] GetSummaries(CancellationToken token, out string error)
        {
            error = null;
            return Api.GetTickers(string.Empty, token).ToObject<CryptoComTicker[]>();
        }

        private static object Range(DateTime from, DateTime to) => new { start_time = from.ToUnixMilliseconds(), end_time = to.ToUnixMilliseconds(), page_size = 200 };

        private T[] Trades<T>(string method, DateTime from, DateTime to, CancellationToken token, out string error) =>
            Items(Call<UserTradesResponse<T>>(method, Range(from, to), token), r => r.TradesList, out error);

        private T[] Orders<T>(string method, object parameters, CancellationToken token, out string error) =>
            Items(Call<API.Entities.CryptoComRestResponse<T>>(method, parameters, token), r => r.OrderList, out error);
    }
}

namespace CryptoComVendor.Integration.Connectors
{
    /// <summary>
    /// The multi-account connector's base: the spot market's data client (symbols, quotes over the spot stream) and
    /// the trading vendor's base over the client (user stream connected after the symbols, open-order book, trade
    /// messages), under the connector's names.
    /// </summary>
    internal abstract class CryptoComConnector : CryptoComTradingVendorBase, IOrderUpdatesHandler
    {
        protected CryptoComConnector(CryptoComClient client, bool supportMarginTrading) : base(client, SymbolType.Crypto, s => new SpotApiClient(s)) =>
            SupportMarginTrading = supportMarginTrading;

        public bool SupportMarginTrading { get; }

        protected Dictionary<string, CryptoSymbolInfo> _symbols => 냵냍;
        protected Dictionary<string, MessageOpenOrder> _openOrders => 낦낞;

        protected override VendorSymbol StreamSymbol(string id) => new SpotSymbol(id);

        protected string GenerateClientOrderId() => 낒();

        protected MessageAsset CreateMessageAsset(string currency) => 낭(currency);

        protected virtual MessageOpenOrder GetMessageOpenOrder(OrderItemBase order) => base.낿(order);

        protected override MessageOpenOrder 낿(OrderItemBase order) => GetMessageOpenOrder(order);

        protected MessageTrade GetMessageTrade(ICryptoComTrade trade) => 낿(trade);

        void IOrderUpdatesHandler.HandleOrderUpdate(OrderItemBase order) => 낒(order);

        public virtual IList<MessageTrade> LoadTradesHistory(TradesHistoryRequestParameters parameters, float progressFrom, float progressTo) => new List<MessageTrade>();

        public virtual IList<MessageOrderHistory> LoadOrdersHistory(OrdersHistoryRequestParameters parameters, float progressFrom, float progressTo) => new List<MessageOrderHistory>();

        public override IList<MessageTrade> 낿(TradesHistoryRequestParameters parameters, float progressFrom, float progressTo) => LoadTradesHistory(parameters, progressFrom, progressTo);

        public override IList<MessageOrderHistory> 낿(OrdersHistoryRequestParameters parameters, float progressFrom, float progressTo) => LoadOrdersHistory(parameters, progressFrom, progressTo);
    }
}

namespace CryptoComVendor.Protocol.V2
{
    /// <summary>The spot market's trading client Connect builds: the part's multi-account connector over the spot account (no margin).</summary>
    internal class SpotTradingClient : CryptoComConnectorMultiAccount
    {
        public SpotTradingClient(SpotPrivateApi api, bool isLive) : base(new CryptoComClient(api, false), false) { }
    }
}
