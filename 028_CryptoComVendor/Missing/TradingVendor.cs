using Clients;
using CryptoComVendor.API.Enums;
using CryptoComVendor.API.Interfaces;
using CryptoComVendor.API.Objects;
using CryptoComVendor.API.Objects.Common;
using CryptoComVendor.Protocol.V2;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using 넌;

namespace CryptoComVendor.API.Objects
{
    /// <summary>CryptoComOrder's base, absent from the sources; nothing reads a member of it.</summary>
    internal abstract class CryptoComOrderBase { }
}

namespace 냶
{
    /// <summary>A symbol as the trading vendor's requests read it (its instrument id) and the balance calculator its
    /// leverage: the part's ICryptoComInstrument.</summary>
    internal interface ITradingInstrument : ICryptoComInstrument { }

    /// <summary>An exchange order as the trading vendor reads it: the part's ICryptoComOrder.</summary>
    internal interface ITradingOrder : ICryptoComOrder { }

    /// <summary>An order listed by the REST calls or pushed on user.order: the part's CryptoComOrder; 냚난 is its
    /// creation time (ms), the paging key of the order history.</summary>
    internal class ExchangeOrder : CryptoComOrder, ITradingOrder
    {
        public long 냚난 => CreateTime;
    }

    /// <summary>A trade listed by private/get-trades or pushed on user.trade; 냵낫 is its time (ms), the paging key.</summary>
    internal class ExchangeTrade : UserTrade
    {
        public long 냵낫 => createTime;
    }

    /// <summary>The account's balance: the part's AccountBalance (user.balance, account summary).</summary>
    internal class ExchangeAccountBalance : AccountBalance, CryptoComVendor.Entity.ICryptoComAccount
    {
        public string FormattedCurrency => Currency;
        public double Cash => Balance;
    }

    /// <summary>What the trading vendor offers the balance calculator: a balance-changed handler and the available balances.</summary>
    internal interface IBalancesProvider
    {
        void 낿(Action handler);
        void 낒(Action handler);
        bool 낿(string currency, out double available);

        /// <summary>The balance calculator's names of them.</summary>
        event Action Changed { add => 낿(value); remove => 낒(value); }
        bool TryGetBalance(string currency, out double available) => 낿(currency, out available);
    }

    /// <summary>
    /// The trading vendor's base: the market's data client (symbols 냵냍, quotes) over the exchange client CryptoComExchangeClient, whose
    /// user stream it connects after the symbols; it converts the exchange's trades and gives client order ids.
    /// </summary>
    internal abstract class CryptoComTradingVendorBase : OrderKeepingMarketClient
    {
        private readonly CryptoComExchangeClient client;

        protected CryptoComTradingVendorBase(CryptoComExchangeClient client) : this(client, SymbolType.Futures, s => new DerivativesApiClient(s)) { }

        protected CryptoComTradingVendorBase(CryptoComExchangeClient client, SymbolType symbolType, Func<ClientSettings, ApiClient> createStream) : base(client.Api, symbolType, createStream) => this.client = client;

        protected Dictionary<string, ExchangeSymbol> 냵냍 => symbols;

        /// <summary>A new client order id (CryptoComConsts.ClientOrderIdLength: a hyphenated Guid).</summary>
        protected string 낒() => Guid.NewGuid().ToString();

        public override ConnectionResult Connect(ConnectRequestParameters connectRequestParameters)
        {
            var result = base.Connect(connectRequestParameters);
            if (result.State != ConnectionState.Success)
                return result;
            return client.Connect(connectRequestParameters.CancellationToken, out string error) ? result : ConnectionResult.CreateFail(error);
        }

        public override void Disconnect()
        {
            client.Disconnect();
            base.Disconnect();
        }

        protected virtual MessageTrade 낿(ICryptoComTrade trade) => new MessageTrade(trade.SymbolId)
        {
            TradeId = trade.Id,
            OrderId = trade.OrderId,
            AccountId = a.o.넊(),
            Side = TradingConverters.낿(trade.Side),
            Price = trade.Price,
            Quantity = trade.Quantity,
            DateTime = trade.CreationTimeUTC,
        };
    }
}

namespace 넌
{
    /// <summary>
    /// A market vendor in the composite that keeps the account's open orders (낦낞): an order update keeps an open
    /// order and pushes it; an order that left the book goes to the history and is closed.
    /// </summary>
    internal abstract class OrderKeepingMarketClient : MarketDataClient
    {
        protected readonly Dictionary<string, MessageOpenOrder> 낦낞 = new Dictionary<string, MessageOpenOrder>();

        private readonly 냶.CryptoComSpotClient connection;

        protected OrderKeepingMarketClient(PublicApi api, SymbolType symbolType, Func<ClientSettings, ApiClient> createStream) : base(api, symbolType, createStream) { }

        /// <summary>A vendor over its own client (CryptoComSpotVendor): the client's pushes are this vendor's quotes, trades and book.</summary>
        protected OrderKeepingMarketClient(냶.CryptoComSpotClient client) : base(client.Api, SymbolType.Crypto, null)
        {
            connection = client;
            Hook(client);
        }

        public override bool IsConnected { get => connection?.IsConnected ?? base.IsConnected; protected set => base.IsConnected = value; }

        /// <summary>The periods the exchange's candles come in; a requested period maps to the longest not above it.</summary>
        protected virtual Period[] AllowedPeriods => [Period.MIN1, Period.HOUR1, Period.DAY1];

        protected Period 낿(Period period) => AllowedPeriods.Where(p => p.Ticks <= period.Ticks).DefaultIfEmpty(AllowedPeriods[0]).Last();

        internal virtual bool 낿(string symbolId) => GetSymbol(symbolId) != null;

        internal virtual 냶.ITradingInstrument 낒(string symbolId) => GetSymbol(symbolId);

        internal override bool ContainsSymbol(string symbolId) => 낿(symbolId);

        protected MessageAsset 낭(string currency) => new MessageAsset { Id = currency, Name = currency };

        protected virtual MessageOpenOrder 낿(냶.ITradingOrder order) => new MessageOpenOrder(order.SymbolId)
        {
            OrderId = order.Id,
            AccountId = a.o.넊(),
            Side = TradingConverters.낿(order.Side),
            OrderTypeId = order.Type?.ToApiString(),
            Price = order.Price,
            TotalQuantity = order.Quantity,
            FilledQuantity = order.CumulativeQuantity,
            AverageFillPrice = order.AveragePrice,
            TimeInForce = order.TimeInForce?.ToTradingTimeInForce() ?? TimeInForce.GTC,
            Status = order.ToOrderStatus(),
            LastUpdateTime = order.UpdateTimeUTC,
        };

        internal void 낒(냶.ITradingOrder order)
        {
            var message = 낿(order);
            bool open = message.Status == OrderStatus.Opened || message.Status == OrderStatus.PartiallyFilled;
            lock (낦낞)
            {
                if (open)
                    낦낞[order.Id] = message;
                else
                    낦낞.Remove(order.Id);
            }
            if (open)
                PushMessage(message);
            else
            {
                PushMessage(new MessageOrderHistory(message));
                PushMessage(new MessageCloseOrder { OrderId = order.Id });
            }
        }

        public override IList<MessageOpenOrder> GetPendingOrders(CancellationToken token)
        {
            lock (낦낞)
                return 낦낞.Values.ToList();
        }

        public virtual IList<MessageTrade> 낿(TradesHistoryRequestParameters parameters, float progressFrom, float progressTo) => new List<MessageTrade>();

        public virtual IList<MessageOrderHistory> 낿(OrdersHistoryRequestParameters parameters, float progressFrom, float progressTo) => new List<MessageOrderHistory>();

        public override IList<MessageTrade> GetTrades(TradesHistoryRequestParameters parameters, int progressFrom, int progressTo) => 낿(parameters, progressFrom, progressTo);

        public override IList<MessageOrderHistory> GetOrdersHistory(OrdersHistoryRequestParameters parameters, int progressFrom, int progressTo) => 낿(parameters, progressFrom, progressTo);
    }

    /// <summary>A position (user.positions, private/get-positions): the part's CryptoComPosition; 낿 is its change test.</summary>
    internal class ExchangePosition : CryptoComPosition
    {
        internal bool 낿(ExchangePosition other) => HasSameState(other);
    }

    /// <summary>An order to create: the part's CreateOrderRequest under the trading vendor's factory names.</summary>
    internal class NewOrderRequest
    {
        internal readonly CreateOrderRequest Request;

        private NewOrderRequest(CreateOrderRequest request) => Request = request;

        public string ClientOrderId
        {
            get => Request.ClientOrderId;
            set => Request.ClientOrderId = value;
        }

        internal static NewOrderRequest 낿(냶.ITradingInstrument symbol, CryptoComSide side, double quantity) => new(CreateOrderRequest.Create(symbol, side, quantity));

        internal static NewOrderRequest 낿(냶.ITradingInstrument symbol, CryptoComSide side, double price, double quantity, CryptoComTimeInForce timeInForce, bool postOnly) =>
            new(CreateOrderRequest.Create(symbol, side, price, quantity, timeInForce, postOnly));

        internal static NewOrderRequest 낿(냶.ITradingInstrument symbol, CryptoComSide side, double triggerPrice, double quantity, bool triggerAbove) =>
            new(CreateOrderRequest.Create(symbol, side, triggerPrice, quantity, triggerAbove));

        internal static NewOrderRequest 낿(냶.ITradingInstrument symbol, CryptoComSide side, double price, double triggerPrice, double quantity, bool triggerAbove) =>
            new(CreateOrderRequest.Create(symbol, side, price, triggerPrice, quantity, triggerAbove));
    }

    /// <summary>An order to cancel (private/cancel-order): the part's CryptoComOrderIdParameters.</summary>
    internal class CancelOrderParameters : CryptoComVendor.API.Requests.CryptoComOrderIdParameters
    {
        public CancelOrderParameters(long orderId) : base(orderId) { }
    }

    /// <summary>A position to close at the market (private/close-position): only its instrument.</summary>
    internal class ClosePositionRequest
    {
        [Newtonsoft.Json.JsonProperty("instrument_name")]
        public string SymbolId { get; private set; }

        [Newtonsoft.Json.JsonProperty("type")]
        public CryptoComOrderType Type { get; private set; }

        internal static ClosePositionRequest 낿(냶.ITradingInstrument symbol) => new ClosePositionRequest { SymbolId = symbol.Id, Type = CryptoComOrderType.Market };
    }

    /// <summary>The trading vendor's conversions under one name: the part's CryptoComConverters.</summary>
    internal static class TradingConverters
    {
        internal static CryptoComSide 낿(Side side) => side.ToCryptoComSide();
        internal static Side 낿(CryptoComSide side) => side.ToTradingSide();
        internal static CryptoComTimeInForce 낿(TimeInForce timeInForce) => timeInForce.ToCryptoComTimeInForce();
        internal static long 낿(DateTime time) => time.ToUnixMilliseconds();
        internal static CryptoComPeriod 낿(Period period) => Enum.GetValues<CryptoComPeriod>()[Array.IndexOf(Periods, period)];

        /// <summary>The platform's periods in CryptoComPeriod's order.</summary>
        internal static readonly Period[] Periods = [Period.MIN1, Period.MIN5, Period.MIN15, Period.MIN30, Period.HOUR1, Period.HOUR4, Period.HOUR6,
            Period.HOUR12, Period.DAY1, Period.WEEK1, new Period(BasePeriod.Week, 2), Period.MONTH1];
    }
}

namespace CryptoComVendor.Protocol.V2
{
    /// <summary>The derivatives market's trading client Connect builds: the part's trading vendor CryptoComTradingVendor over the exchange client.</summary>
    internal class DerivativeTradingClient : 냶.CryptoComTradingVendor
    {
        public DerivativeTradingClient(DerivativePrivateApi api) : base(new 냶.CryptoComExchangeClient(api)) { }
    }
}

namespace TradingPlatform.BusinessLayer
{
    internal static class SettingItemJoins
    {
        /// <summary>The trading vendor's call form of GetVisibleValueOrDefault (default where the setting is absent or hidden).</summary>
        internal static T GetVisibleValue<T>(this IList<SettingItem> items, string name) => items.GetVisibleValueOrDefault(default(T), name);
    }
}

namespace CryptoComVendor.API.Objects.Common
{
    internal partial class CryptoComPosition
    {
        /// <summary>The type IsBasket compares with (absent from the repository: a marker of its name).</summary>
        internal const string BASKET_POSITION_SYMBOL_TYPE = "{BASKET_POSITION_SYMBOL_TYPE}";
    }
}
