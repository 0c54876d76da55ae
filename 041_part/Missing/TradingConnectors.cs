// The trading connectors the entry vendor's advanced mode creates (HuobiSpotTradingConnector and the three
// derivative forms) were absent; written from their callers. The spot one adds the signed private REST API of the
// exchange's spot account: accounts, balances, open orders, limit/market place and cancel (the part's
// HuobiSpotOrderType/HuobiSpotOrderState name the wire values) and its private stream (fills and the
// exchange's cancels reach the core; the account updates carry the balances an order, fill or cancel moved). The derivative forms trade their market through the signed derivative routes
// (DerivativeTrading.cs): the part's own derivative trading (HuobiGlobalFullVendorBase and its clients) stands on
// absent types.
using System.Globalization;
using System.Net.Http;
using HuobiGlobalFullVendor.API;
using HuobiGlobalFullVendor.Models;
using HuobiGlobalFullVendor.Protocol.REST;
using HuobiGlobalVendor.SignGeneration;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace HuobiGlobalFullVendor
{
    internal class HuobiSpotTradingConnector : HuobiSpotConnector
    {
        /// <summary>The settings' default: no account chosen, the first spot account is used.</summary>
        private const string ANY_ACCOUNT = "VALUE";
        private readonly string accountSetting;
        private readonly HuobiTradingApiConnection trading;
        private long requestId;
        private HuobiPrivateStream privateStream;

        public HuobiSpotTradingConnector(HuobiTradingApiConnection connection, string account) : base(connection)
        {
            trading = connection;
            accountSetting = account;
        }

        /// <summary>The spot account orders go to.</summary>
        internal string AccountId { get; private set; }

        public override ConnectionResult Connect(ConnectRequestParameters parameters)
        {
            var result = base.Connect(parameters);
            if (!result.Success)
                return result;
            try
            {
                var accounts = trading.SendSigned(HttpMethod.Get, "v1/account/accounts", null, null, parameters.CancellationToken)["data"] as JArray ?? new JArray();
                var spot = accounts.Where(a => (string)a["type"] == "spot").ToList();
                var chosen = string.IsNullOrEmpty(accountSetting) || accountSetting == ANY_ACCOUNT
                    ? spot.FirstOrDefault()
                    : spot.FirstOrDefault(a => (string)a["id"] == accountSetting);
                if (chosen == null)
                    return ConnectionResult.CreateFail(loc._("Spot account not found"), null);
                AccountId = (string)chosen["id"];

                // The account's order events (fills and the exchange's cancels reach the core) and its balance updates.
                privateStream = new HuobiPrivateStream(Connection.Endpoint.TradingWss, Connection.Endpoint.ApiKey, Connection.Endpoint.SecretKey);
                privateStream.Data += OnPrivateData;
                privateStream.Connect(parameters.CancellationToken, 낰.HuobiSpotTopics.Orders, 낰.HuobiSpotTopics.AccountsUpdate);
                return result;
            }
            catch (Exception ex)
            {
                Disconnect();
                return ConnectionResult.CreateFail(ex.Message, null);
            }
        }

        public override void Disconnect()
        {
            privateStream?.Dispose();
            privateStream = null;
            base.Disconnect();
        }

        /// <summary>
        /// An order event of the private stream (the part's HuobiGlobalOrderUpdate; a fill's id is its
        /// HuobiGlobalTradeUpdate's): a fill ("trade") is the account's trade and leaves the order partly
        /// filled or closes it when filled; a cancellation closes the order.
        /// </summary>
        private void OnPrivateData(string channel, JToken data)
        {
            if (channel == 낰.HuobiSpotTopics.AccountsUpdate && data != null)
            {
                // An account update (the part's HuobiBalanceUpdate): a currency's balance and available amount after
                // a change; the part's spot vendor takes those of its own account only.
                var balance = data.ToObject<HuobiBalanceUpdate>();
                if (balance.AccountId == AccountId)
                    PushMessage(new MessageCryptoAssetBalances
                    {
                        AccountId = AccountId,
                        AssetId = balance.Currency.ToUpperInvariant(),
                        AvailableBalance = balance.Available,
                        ReservedBalance = balance.Balance - balance.Available,
                        TotalBalance = balance.Balance,
                        Equity = balance.Balance
                    });
                return;
            }
            if (!channel.StartsWith("orders#") || data == null)
                return;
            var update = data.ToObject<낣.HuobiGlobalOrderUpdate>();
            var orderId = update.Id;
            switch (update.EventType)
            {
                case "trade":
                    var isLimit = update.Type is HuobiSpotOrderType.BuyLimit or HuobiSpotOrderType.SellLimit;
                    var side = update.Side == HoubiGlobalSide.Buy ? Side.Buy : Side.Sell;
                    PushMessage(new MessageTrade
                    {
                        TradeId = data.ToObject<낣.HuobiGlobalTradeUpdate>().TradeId.ToString(),
                        SymbolId = update.Symbol,
                        AccountId = AccountId,
                        OrderId = orderId,
                        OrderTypeId = isLimit ? OrderType.Limit : OrderType.Market,
                        Side = side,
                        Price = update.TradePrice ?? double.NaN,
                        Quantity = update.TradeVolume ?? 0,
                        DateTime = update.TradeTime ?? default
                    });
                    if (update.Status == HuobiSpotOrderState.Filled)
                        PushMessage(new MessageCloseOrder { OrderId = orderId });
                    else
                        PushMessage(new MessageOpenOrder(update.Symbol)
                        {
                            OrderId = orderId,
                            AccountId = AccountId,
                            OrderTypeId = isLimit ? OrderType.Limit : OrderType.Market,
                            Side = side,
                            Price = isLimit ? update.Price : double.NaN,
                            TotalQuantity = update.Size ?? 0,
                            FilledQuantity = update.ExecAmt ?? 0,
                            Status = OrderStatus.PartiallyFilled,
                            OriginalStatus = TradingPlatform.BusinessLayer.Utils.EnumExtensions.GetEnumMember(update.Status),
                            TimeInForce = TimeInForce.GTC,
                            LastUpdateTime = update.TradeTime ?? default
                        });
                    break;
                case "cancellation":
                    PushMessage(new MessageCloseOrder { OrderId = orderId });
                    break;
            }
        }

        public override IList<MessageAccount> GetAccounts(CancellationToken token) => new List<MessageAccount>
        {
            new MessageCryptoAccount { AccountId = AccountId, AccountName = "Spot " + AccountId, NettingType = NettingType.Default }
        };

        /// <summary>One balance per currency: "trade" is available, "frozen" reserved.</summary>
        public override IList<MessageCryptoAssetBalances> GetCryptoAssetBalances(CancellationToken token)
        {
            var balances = new Dictionary<string, MessageCryptoAssetBalances>();
            var account = trading.SendSigned(HttpMethod.Get, $"v1/account/accounts/{AccountId}/balance", null, null, token)["data"]?.ToObject<낣.HuobiSpotAccountBalances>();
            foreach (var item in account?.List ?? Array.Empty<낰.HuobiSpotBalance>())
            {
                var asset = item.Currency.ToUpperInvariant();
                if (!balances.TryGetValue(asset, out var balance))
                    balances[asset] = balance = new MessageCryptoAssetBalances { AccountId = AccountId, AssetId = asset };
                if (item.Type == HuobiBalanceType.Frozen)
                    balance.ReservedBalance += item.Balance;
                else
                    balance.AvailableBalance += item.Balance;
                balance.TotalBalance = balance.AvailableBalance + balance.ReservedBalance;
                balance.Equity = balance.TotalBalance;
            }

            return balances.Values.ToList();
        }

        public override IList<OrderType> GetAllowedOrderTypes(CancellationToken token) => new List<OrderType>
        {
            new LimitOrderType(TimeInForce.GTC),
            new MarketOrderType(TimeInForce.GTC)
        };

        public override IList<MessageOpenOrder> GetPendingOrders(CancellationToken token)
        {
            var query = new HuobiGlobalParametersCollection().AddParam("account-id", AccountId);
            var json = trading.SendSigned(HttpMethod.Get, "v1/order/openOrders", query, null, token);
            return (json["data"]?.ToObject<HuobiOrder[]>() ?? Array.Empty<HuobiOrder>()).Select(CreateOrder).ToList();
        }

        public override TradingOperationResult PlaceOrder(PlaceOrderRequestParameters parameters)
        {
            var id = Interlocked.Increment(ref requestId);
            // The part's place request: its factories give the wire type of the side and time in force (a limit GTC
            // is "buy-limit", a market GTC "buy-market"); one they don't map is refused.
            var symbol = new HuobiSpotSymbol { SymbolId = parameters.SymbolId };
            HuobiPlaceOrderRequest body;
            if (parameters.OrderTypeId == OrderType.Limit)
                body = HuobiPlaceOrderRequest.CreateLimitOrder(symbol, AccountId, parameters.Price, parameters.Quantity, parameters.Side, parameters.TimeInForce);
            else if (parameters.OrderTypeId == OrderType.Market)
            {
                // The exchange reads a buy-market's amount as the quote currency to spend: the quantity at the symbol's
                // ask, rounded to the pair's amount precision, as the part's spot vendor sends it (the quantity without an ask).
                var amount = parameters.Side == Side.Buy && parameters.Symbol?.Ask is double ask and > 0
                    ? Math.Round(parameters.Quantity * ask, (int)Math.Round(-Math.Log10(instruments[parameters.SymbolId].LotStep)))
                    : parameters.Quantity;
                body = HuobiPlaceOrderRequest.CreateMarketOrder(symbol, AccountId, amount, parameters.Side, parameters.TimeInForce);
            }
            else
                return TradingOperationResult.CreateError(id, loc._("Order type is not supported"));
            if (!body.Type.HasValue)
                return TradingOperationResult.CreateError(id, loc._("Order type is not supported") + ": " + parameters.TimeInForce);
            body.Source = "spot-api";
            try
            {
                var orderId = (string)trading.SendSigned(HttpMethod.Post, "v1/order/orders/place", null, body, parameters.CancellationToken)["data"];
                // A market order fills at once: its fill on the private stream (which may come before this answer)
                // is its only news, so it is not pushed as opened to stay open.
                if (parameters.OrderTypeId == OrderType.Limit)
                    PushMessage(new MessageOpenOrder(parameters.SymbolId)
                {
                    OrderId = orderId,
                    AccountId = AccountId,
                    OrderTypeId = parameters.OrderTypeId,
                    Side = parameters.Side,
                    Price = parameters.OrderTypeId == OrderType.Limit ? parameters.Price : double.NaN,
                    TotalQuantity = parameters.Quantity,
                    TimeInForce = parameters.TimeInForce,
                    Status = OrderStatus.Opened,
                    LastUpdateTime = Core.Instance.TimeUtils.DateTimeUtcNow
                });
                return TradingOperationResult.CreateSuccess(id, orderId);
            }
            catch (Exception ex)
            {
                return TradingOperationResult.CreateError(id, ex.Message);
            }
        }

        public override TradingOperationResult CancelOrder(CancelOrderRequestParameters parameters)
        {
            var id = Interlocked.Increment(ref requestId);
            try
            {
                trading.SendSigned(HttpMethod.Post, $"v1/order/orders/{parameters.OrderId}/submitcancel", null, null, parameters.CancellationToken);
                PushMessage(new MessageCloseOrder { OrderId = parameters.OrderId });
                return TradingOperationResult.CreateSuccess(id, parameters.OrderId);
            }
            catch (Exception ex)
            {
                return TradingOperationResult.CreateError(id, ex.Message);
            }
        }

        /// <summary>The account's fills ("match results") of the range, per symbol asked (all spot pairs when none).</summary>
        public override IList<MessageTrade> GetTrades(TradesHistoryRequestParameters parameters)
        {
            var result = new List<MessageTrade>();
            foreach (var symbolId in parameters.SymbolIds?.Where(OwnsSymbol) ?? instruments.Keys)
            {
                var query = new HuobiGlobalParametersCollection()
                    .AddParam("symbol", symbolId)
                    .AddParam("start-time", new DateTimeOffset(parameters.From).ToUnixTimeMilliseconds().ToString())
                    .AddParam("end-time", new DateTimeOffset(parameters.To).ToUnixTimeMilliseconds().ToString())
                    .AddParam("size", "500");
                foreach (var item in trading.SendSigned(HttpMethod.Get, "v1/order/matchresults", query, null, parameters.CancellationToken)["data"] ?? new JArray())
                {
                    // The part's match result; its side it leaves to the fill's order type, read beside it.
                    var fill = item.ToObject<낣.HuobiGlobalMatchResult>();
                    var type = item["type"].ToObject<HuobiSpotOrderType>();
                    result.Add(new MessageTrade
                    {
                        TradeId = fill.TradeId.ToString(CultureInfo.InvariantCulture),
                        SymbolId = fill.Symbol,
                        AccountId = AccountId,
                        OrderId = fill.OrderId.ToString(CultureInfo.InvariantCulture),
                        OrderTypeId = type is HuobiSpotOrderType.BuyLimit or HuobiSpotOrderType.SellLimit ? OrderType.Limit : OrderType.Market,
                        Side = type is HuobiSpotOrderType.BuyLimit or HuobiSpotOrderType.BuyMarket ? Side.Buy : Side.Sell,
                        Price = fill.Price ?? 0,
                        Quantity = fill.Size ?? 0,
                        DateTime = fill.TradeTime ?? default
                    });
                }
            }

            return result.OrderBy(t => t.DateTime).ToList();
        }

        /// <summary>The account's orders of the range that are done (filled or cancelled), per symbol asked (all spot pairs when none).</summary>
        public override IList<MessageOrderHistory> GetOrdersHistory(OrdersHistoryRequestParameters parameters)
        {
            var result = new List<MessageOrderHistory>();
            foreach (var symbolId in parameters.SymbolIds?.Where(OwnsSymbol) ?? instruments.Keys)
            {
                var query = new HuobiGlobalParametersCollection()
                    .AddParam("symbol", symbolId)
                    .AddParam("states", "filled,partial-canceled,canceled")
                    .AddParam("start-time", new DateTimeOffset(parameters.From).ToUnixTimeMilliseconds().ToString())
                    .AddParam("end-time", new DateTimeOffset(parameters.To).ToUnixTimeMilliseconds().ToString());
                foreach (var item in trading.SendSigned(HttpMethod.Get, "v1/order/orders", query, null, parameters.CancellationToken)["data"]?.ToObject<HuobiOrder[]>() ?? Array.Empty<HuobiOrder>())
                {
                    var order = CreateOrder(new MessageOrderHistory(item.SymbolId), item);
                    order.Status = item.State == HuobiSpotOrderState.Filled ? OrderStatus.Filled : OrderStatus.Cancelled;
                    result.Add(order);
                }
            }

            return result;
        }

        /// <summary>Every spot symbol and account gets the part's spot balance calculator (as its spot vendor hands it).</summary>
        protected override IBalanceCalculator CreateBalanceCalculator(Symbol symbol, Account account) => new 낰.HuobiSpotBalanceCalculator();

        /// <summary>An open order of the exchange ("buy-limit", "submitted"...), read into the part's HuobiOrder, as the core's order.</summary>
        private MessageOpenOrder CreateOrder(HuobiOrder item) => CreateOrder(new MessageOpenOrder(item.SymbolId), item);

        private static T CreateOrder<T>(T order, HuobiOrder item) where T : MessageOpenOrder
        {
            var type = item.OriginalOrderType;
            var isLimit = type is HuobiSpotOrderType.BuyLimit or HuobiSpotOrderType.SellLimit;
            order.OrderId = item.Id;
            order.AccountId = item.AccountId.ToString(CultureInfo.InvariantCulture);
            order.OrderTypeId = isLimit ? OrderType.Limit : OrderType.Market;
            order.Side = type is HuobiSpotOrderType.BuyLimit or HuobiSpotOrderType.BuyMarket ? Side.Buy : Side.Sell;
            order.Price = isLimit ? (double)item.Price : double.NaN;
            order.TotalQuantity = (double)item.Amount;
            order.FilledQuantity = (double)item.FilledAmount;
            order.Status = item.State == HuobiSpotOrderState.PartialFilled ? OrderStatus.PartiallyFilled : OrderStatus.Opened;
            order.OriginalStatus = TradingPlatform.BusinessLayer.Utils.EnumExtensions.GetEnumMember(item.State);
            order.TimeInForce = TimeInForce.GTC;
            order.LastUpdateTime = DateTimeOffset.FromUnixTimeMilliseconds(item.CreatedAt).UtcDateTime;
            return order;
        }
    }

    internal class HuobiFuturesTradingConnector : HuobiFuturesConnector
    {
        public HuobiFuturesTradingConnector(HuobiTradingApifConnection connection) : base(connection) { }

        public override IList<MessageCryptoAssetBalances> GetCryptoAssetBalances(CancellationToken token) => LoadDerivativeBalances(token);
        public override IList<MessageOpenPosition> GetPositions(CancellationToken token) => LoadDerivativePositions(token);
        public override IList<MessageOpenOrder> GetPendingOrders(CancellationToken token) => LoadDerivativeOrders(token);
        public override IList<OrderType> GetAllowedOrderTypes(CancellationToken token) => DerivativeOrderTypes();
        public override TradingOperationResult PlaceOrder(PlaceOrderRequestParameters parameters) => PlaceDerivativeOrder(parameters);
        public override TradingOperationResult CancelOrder(CancelOrderRequestParameters parameters) => CancelDerivativeOrder(parameters);
        public override TradingOperationResult ClosePosition(ClosePositionRequestParameters parameters) => CloseDerivativePosition(parameters);
        public override IList<MessageOrderHistory> GetOrdersHistory(OrdersHistoryRequestParameters parameters) => LoadDerivativeOrdersHistory(parameters);
        public override IList<MessageTrade> GetTrades(TradesHistoryRequestParameters parameters) => LoadDerivativeTrades(parameters);
    }

    internal class HuobiSwapTradingConnector : HuobiSwapConnector
    {
        public HuobiSwapTradingConnector(HuobiTradingApisConnection connection) : base(connection) { }

        public override IList<MessageCryptoAssetBalances> GetCryptoAssetBalances(CancellationToken token) => LoadDerivativeBalances(token);
        public override IList<MessageOpenPosition> GetPositions(CancellationToken token) => LoadDerivativePositions(token);
        public override IList<MessageOpenOrder> GetPendingOrders(CancellationToken token) => LoadDerivativeOrders(token);
        public override IList<OrderType> GetAllowedOrderTypes(CancellationToken token) => DerivativeOrderTypes();
        public override TradingOperationResult PlaceOrder(PlaceOrderRequestParameters parameters) => PlaceDerivativeOrder(parameters);
        public override TradingOperationResult CancelOrder(CancelOrderRequestParameters parameters) => CancelDerivativeOrder(parameters);
        public override TradingOperationResult ClosePosition(ClosePositionRequestParameters parameters) => CloseDerivativePosition(parameters);
        public override IList<MessageOrderHistory> GetOrdersHistory(OrdersHistoryRequestParameters parameters) => LoadDerivativeOrdersHistory(parameters);
        public override IList<MessageTrade> GetTrades(TradesHistoryRequestParameters parameters) => LoadDerivativeTrades(parameters);
    }

    internal class HuobiSwapReverseTradingConnector : HuobiSwapReverseConnector
    {
        public HuobiSwapReverseTradingConnector(HuobiTradingApiiConnection connection) : base(connection) { }

        public override IList<MessageCryptoAssetBalances> GetCryptoAssetBalances(CancellationToken token) => LoadDerivativeBalances(token);
        public override IList<MessageOpenPosition> GetPositions(CancellationToken token) => LoadDerivativePositions(token);
        public override IList<MessageOpenOrder> GetPendingOrders(CancellationToken token) => LoadDerivativeOrders(token);
        public override IList<OrderType> GetAllowedOrderTypes(CancellationToken token) => DerivativeOrderTypes();
        public override TradingOperationResult PlaceOrder(PlaceOrderRequestParameters parameters) => PlaceDerivativeOrder(parameters);
        public override TradingOperationResult CancelOrder(CancelOrderRequestParameters parameters) => CancelDerivativeOrder(parameters);
        public override TradingOperationResult ClosePosition(ClosePositionRequestParameters parameters) => CloseDerivativePosition(parameters);
        public override IList<MessageOrderHistory> GetOrdersHistory(OrdersHistoryRequestParameters parameters) => LoadDerivativeOrdersHistory(parameters);
        public override IList<MessageTrade> GetTrades(TradesHistoryRequestParameters parameters) => LoadDerivativeTrades(parameters);
    }
}
