// The derivative markets' trading in advanced mode, absent from the part (its derivative trading vendor and API
// clients stand on absent obfuscated types; their REST members are empty defaults), written from the callers: the
// composite HuobiTradingConnectors asks each connector for balances, positions, open orders, place, cancel, close and
// the order and fills histories;
// all of them belong to the one derivatives account the composite lists (as the part's AggregateVendor does). The
// routes are the market's signed private REST API (all POST with a JSON body), named by the connection: where the
// part's derivative REST clients name a route or the contract code and order id fields through their hidden accessors
// (a.az), these call the same accessors. The part's models write and read them: PlaceOrderRequest (the place body),
// AccountInfo and DerivativePosition (the linear swaps' UsdtSwapAccountInfo and UsdtSwapPosition, whose id carries the
// margin mode), NativeDerivativeOrder, OrderIdResponse (the place answer) and PlaceOrderResponse (the cancel answer:
// "errors" and "successes").
using System.Collections.Concurrent;
using System.Net.Http;
using HuobiGlobalFullVendor.API;
using HuobiGlobalFullVendor.API.Models;
using HuobiGlobalFullVendor.Derivatives;
using HuobiGlobalFullVendor.UsdtSwaps;
using Newtonsoft.Json.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace HuobiGlobalFullVendor
{
    internal abstract partial class HuobiDerivativeConnector
    {
        /// <summary>The contract of each order placed or listed, for its cancel.</summary>
        private readonly ConcurrentDictionary<string, string> orderSymbols = new();
        private long tradingRequestId;

        private JToken PrivatePost(string route, object body, CancellationToken token) =>
            Connection.SendSigned(HttpMethod.Post, route, null, body ?? new Dictionary<string, object>(), token)["data"];

        /// <summary>The one derivatives account (the part's AggregateVendor's) that positions, orders and margins belong to.</summary>
        internal static string DerivativeAccountId => global::a.az.냉();

        /// <summary>The value of the connection's OrderKeyParameter for a contract: its code, or its coin for futures.</summary>
        private string OrderKey(string symbolId) => Connection.OrderKeyParameter != global::a.az.낭냴() && instruments.TryGetValue(symbolId, out var instrument)
            ? instrument.BaseAsset
            : symbolId;

        protected static IList<OrderType> DerivativeOrderTypes() => new List<OrderType>
        {
            new LimitOrderType(TimeInForce.GTC),
            new MarketOrderType(TimeInForce.IOC)
        };

        /// <summary>
        /// The market's margin accounts (one per coin for futures, per contract for swaps) as balances of their margin
        /// asset in the derivatives account: "margin_available" is free, the rest holds positions and orders.
        /// </summary>
        protected IList<MessageCryptoAssetBalances> LoadDerivativeBalances(CancellationToken token) =>
            (PrivatePost(Connection.AccountInfoPath, null, token) ?? new JArray())
            .Select(item => Connection.Market == HuobiSymbolType.UsdtSwap ? item.ToObject<UsdtSwapAccountInfo>() : item.ToObject<global::낰.AccountInfo>())
            .Select(info => new MessageCryptoAssetBalances
            {
                AccountId = DerivativeAccountId,
                AssetId = ((info as UsdtSwapAccountInfo)?.MarginAsset ?? info.Currency).ToUpperInvariant(),
                TotalBalance = info.MarginBalance,
                AvailableBalance = info.MarginAvailable,
                ReservedBalance = info.MarginBalance - info.MarginAvailable,
                Equity = info.MarginBalance
            }).ToList();

        protected IList<MessageOpenPosition> LoadDerivativePositions(CancellationToken token) =>
            (PrivatePost(Connection.PositionInfoPath, null, token) ?? new JArray())
            .Select(item => Connection.Market == HuobiSymbolType.UsdtSwap ? item.ToObject<UsdtSwapPosition>() : item.ToObject<DerivativePosition>())
            .Where(p => p.IsActive)
            .Select(p => new MessageOpenPosition(p.ContractCode)
            {
                PositionId = p.Id,
                AccountId = DerivativeAccountId,
                Side = p.Side == HoubiGlobalSide.Buy ? Side.Buy : Side.Sell,
                Quantity = p.Volume,
                OpenPrice = p.Price
            }).ToList();

        /// <summary>The open orders of every instrument key of the market (the route asks one at a time).</summary>
        protected IList<MessageOpenOrder> LoadDerivativeOrders(CancellationToken token)
        {
            var result = new List<MessageOpenOrder>();
            foreach (var key in instruments.Keys.Select(OrderKey).Distinct())
            {
                var data = PrivatePost(Connection.OpenOrdersPath, new Dictionary<string, object> { [Connection.OrderKeyParameter] = key }, token);
                foreach (var item in data?["orders"]?.ToObject<NativeDerivativeOrder[]>() ?? Array.Empty<NativeDerivativeOrder>())
                {
                    var order = CreateDerivativeOrder(new MessageOpenOrder(item.ContractCode), item);
                    orderSymbols[order.OrderId] = order.SymbolId;
                    result.Add(order);
                }
            }

            return result;
        }

        private static T CreateDerivativeOrder<T>(T order, NativeDerivativeOrder item) where T : MessageOpenOrder
        {
            order.OrderId = item.OrderId;
            order.AccountId = DerivativeAccountId;
            order.OrderTypeId = item.OrderPriceType == HoubiGlobalDirevativeOrderPriceType.Limit ? OrderType.Limit : OrderType.Market;
            order.Side = item.Side == HoubiGlobalSide.Buy ? Side.Buy : Side.Sell;
            order.Price = item.Price;
            order.TotalQuantity = item.Volume;
            order.FilledQuantity = item.TradeVolume;
            order.Status = item.TradeVolume > 0 ? OrderStatus.PartiallyFilled : OrderStatus.Opened;
            order.OriginalStatus = item.Status.ToString();
            order.TimeInForce = TimeInForce.GTC;
            order.LastUpdateTime = item.CreateTime;
            return order;
        }

        /// <summary>The whole days back to From the part's derivatives vendor asks for (at most 90); -1 when To is older.</summary>
        private static int HistoryDays(DateTime from, DateTime to)
        {
            var now = Core.Instance.TimeUtils.DateTimeUtcNow;
            return (now - to).TotalDays > 90 ? -1 : Math.Min(90, (int)Math.Ceiling((now - from).TotalDays));
        }

        /// <summary>Every page (50 a page) of a history route for each contract of the market.</summary>
        private IEnumerable<JToken> HistoryItems<TPage>(string route, Dictionary<string, object> fields, CancellationToken token) where TPage : global::낰.PagedData<JToken>
        {
            foreach (var contract in instruments.Keys)
            {
                for (short page = 1, pages = 1; page <= pages && !token.IsCancellationRequested; page++)
                {
                    var data = PrivatePost(route, new Dictionary<string, object>(fields)
                    {
                        [global::a.az.낭남()] = 50,
                        [global::a.az.낭냴()] = contract,
                        [global::a.az.낭낺()] = page
                    }, token)?.ToObject<TPage>();
                    pages = data?.TotalPage ?? 0;
                    foreach (var item in data?.Items ?? Array.Empty<JToken>())
                        yield return item;
                }
            }
        }

        /// <summary>
        /// The market's fills of the range (all transaction types), as the part's derivatives vendor loads them; the
        /// part's DerivativeMatchTrade reads each. An error is shown as a refusal and what was loaded so far is returned.
        /// </summary>
        protected IList<MessageTrade> LoadDerivativeTrades(TradesHistoryRequestParameters parameters)
        {
            var result = new List<MessageTrade>();
            var days = HistoryDays(parameters.From, parameters.To);
            if (Connection.FillsPath == null || days < 0)
                return result;
            try
            {
                var fields = new Dictionary<string, object> { [global::a.az.낭낽()] = (int)HoubiGlobalDirevativeTradeTransactionType.All, [global::a.az.낭냵()] = days };
                foreach (var item in HistoryItems<global::낰.TradesPage<JToken>>(Connection.FillsPath, fields, parameters.CancellationToken))
                {
                    var trade = item.ToObject<global::낣.DerivativeMatchTrade>();
                    if (trade.CreateTime < parameters.From || trade.CreateTime > parameters.To)
                        continue;
                    result.Add(new MessageTrade
                    {
                        AccountId = DerivativeAccountId,
                        Price = trade.Price,
                        OrderId = trade.OrderId,
                        Side = trade.Side == HoubiGlobalSide.Buy ? Side.Buy : Side.Sell,
                        SymbolId = trade.ContractCode,
                        Quantity = trade.Volume,
                        DateTime = trade.CreateTime,
                        TradeId = trade.TradeId,
                        Fee = new PnLItem { AssetID = trade.FeeAsset?.ToUpperInvariant(), Value = trade.Fee }
                    });
                }
            }
            catch (Exception ex)
            {
                PushMessage(MessageDealTicket.CreateRefuseDealTicket(ex.Message));
            }
            return result;
        }

        /// <summary>
        /// The market's orders of the range, as the part's derivatives vendor loads them: at most 90 days back, asked
        /// per contract over whole days (50 a page), kept when created within From..To; an error is shown as a refusal
        /// and what was loaded so far is returned.
        /// </summary>
        protected IList<MessageOrderHistory> LoadDerivativeOrdersHistory(OrdersHistoryRequestParameters parameters)
        {
            var result = new List<MessageOrderHistory>();
            var days = HistoryDays(parameters.From, parameters.To);
            if (Connection.HistoryOrdersPath == null || days < 0)
                return result;
            try
            {
                var fields = new Dictionary<string, object>
                {
                    [global::a.az.낭낽()] = 0,
                    [global::a.az.낭넁()] = 0,
                    [global::a.az.낭넏()] = global::a.az.낭냧(),
                    [global::a.az.낭냵()] = days
                };
                foreach (var item in HistoryItems<global::낰.OrdersPage<JToken>>(Connection.HistoryOrdersPath, fields, parameters.CancellationToken).Select(i => i.ToObject<NativeDerivativeOrder>()))
                {
                    var order = CreateDerivativeOrder(new MessageOrderHistory(item.ContractCode), item);
                    if (order.LastUpdateTime < parameters.From || order.LastUpdateTime > parameters.To)
                        continue;
                    // the part's ToOrderStatus
                    order.Status = item.Status switch
                    {
                        HoubiGlobalDirevativeOrderStatus.PartiallyMatched => OrderStatus.PartiallyFilled,
                        HoubiGlobalDirevativeOrderStatus.FullyMatched => OrderStatus.Filled,
                        HoubiGlobalDirevativeOrderStatus.CancelledWithPartiallyMatched or HoubiGlobalDirevativeOrderStatus.Cancelled
                            or HoubiGlobalDirevativeOrderStatus.Cancelling => OrderStatus.Cancelled,
                        _ => OrderStatus.Opened
                    };
                    result.Add(order);
                }
            }
            catch (Exception ex)
            {
                PushMessage(MessageDealTicket.CreateRefuseDealTicket(ex.Message));
            }
            return result;
        }

        /// <summary>
        /// A contract order: a limit order at its price, a market order at the opposite best price ("opponent"). It
        /// opens a position, or closes the position named by PositionId; the leverage is the held position's (1 when
        /// none is held), as the exchange refuses another while a position is open.
        /// </summary>
        protected TradingOperationResult PlaceDerivativeOrder(PlaceOrderRequestParameters parameters)
        {
            var id = Interlocked.Increment(ref tradingRequestId);
            var isLimit = parameters.OrderTypeId == OrderType.Limit;
            if (!isLimit && parameters.OrderTypeId != OrderType.Market)
                return TradingOperationResult.CreateError(id, loc._("Order type is not supported"));
            try
            {
                var held = (PrivatePost(Connection.PositionInfoPath, new Dictionary<string, object> { [global::a.az.낭냴()] = parameters.SymbolId }, parameters.CancellationToken) ?? new JArray())
                    .Select(p => p.ToObject<DerivativePosition>()).FirstOrDefault(p => p.ContractCode == parameters.SymbolId && p.IsActive);
                var contract = new ContractSymbol { ContractCode = parameters.SymbolId };
                var isOpen = string.IsNullOrEmpty(parameters.PositionId);
                var body = isLimit
                    ? PlaceOrderRequest.Create(contract, parameters.Price, (long)parameters.Quantity, parameters.Side, held?.LeverRate ?? 1, false, isOpen, TimeInForce.GTC, HoubiGlobalDirevativePlaceOrderPriceType.OrderPrice)
                    : PlaceOrderRequest.Create(contract, (long)parameters.Quantity, parameters.Side, held?.LeverRate ?? 1, isOpen, TimeInForce.GTC);
                var answer = PrivatePost(Connection.PlaceOrderPath, body, parameters.CancellationToken)?.ToObject<OrderIdResponse>();
                if (answer?.IsSuccess != true)
                    return TradingOperationResult.CreateError(id, loc._("The exchange returned no order id"));
                orderSymbols[answer.OrderId] = parameters.SymbolId;
                if (isLimit)
                    PushMessage(new MessageOpenOrder(parameters.SymbolId)
                    {
                        OrderId = answer.OrderId,
                        AccountId = DerivativeAccountId,
                        OrderTypeId = OrderType.Limit,
                        Side = parameters.Side,
                        Price = parameters.Price,
                        TotalQuantity = (long)parameters.Quantity,
                        TimeInForce = TimeInForce.GTC,
                        Status = OrderStatus.Opened,
                        LastUpdateTime = Core.Instance.TimeUtils.DateTimeUtcNow
                    });
                else
                {
                    // A market order fills at once, and the derivative private streams (the part's position updates)
                    // are absent: the contract's position as the exchange now holds it is reported, as the part's
                    // OnPositionUpdate does, and the held one a close order ended is closed.
                    var positions = LoadDerivativePositions(parameters.CancellationToken).Where(p => p.SymbolId == parameters.SymbolId).ToList();
                    foreach (var position in positions)
                        PushMessage(position);
                    if (!isOpen && positions.All(p => p.PositionId != parameters.PositionId))
                        PushMessage(new MessageClosePosition { PositionId = parameters.PositionId });
                }
                return TradingOperationResult.CreateSuccess(id, answer.OrderId);
            }
            catch (Exception ex)
            {
                return TradingOperationResult.CreateError(id, ex.Message);
            }
        }

        /// <summary>
        /// Closes a held position (its id is the part's DerivativePosition.Id: contract and LONG/SHORT) with an opposite
        /// market order of the close quantity, or of the whole position.
        /// </summary>
        protected TradingOperationResult CloseDerivativePosition(ClosePositionRequestParameters parameters)
        {
            var position = LoadDerivativePositions(parameters.CancellationToken).FirstOrDefault(p => p.PositionId == parameters.PositionId);
            if (position == null)
                return TradingOperationResult.CreateError(parameters.RequestId, loc._("Position not found"));
            return PlaceDerivativeOrder(new PlaceOrderRequestParameters
            {
                SymbolId = position.SymbolId,
                Side = position.Side == Side.Buy ? Side.Sell : Side.Buy,
                OrderTypeId = OrderType.Market,
                Quantity = double.IsNaN(parameters.CloseQuantity) ? position.Quantity : parameters.CloseQuantity,
                PositionId = position.PositionId,
                CancellationToken = parameters.CancellationToken
            });
        }

        /// <summary>Cancels by id; the exchange answers the ids cancelled ("successes") and the refused ones ("errors").</summary>
        protected TradingOperationResult CancelDerivativeOrder(CancelOrderRequestParameters parameters)
        {
            var id = Interlocked.Increment(ref tradingRequestId);
            var symbolId = parameters.Order?.Symbol?.Id;
            if (symbolId == null && !orderSymbols.TryGetValue(parameters.OrderId ?? string.Empty, out symbolId))
                return TradingOperationResult.CreateError(id, loc._("Order not found"));
            try
            {
                var answer = PrivatePost(Connection.CancelOrderPath, new Dictionary<string, object>
                {
                    [global::a.az.낭낕()] = parameters.OrderId,
                    [Connection.OrderKeyParameter] = OrderKey(symbolId)
                }, parameters.CancellationToken)?.ToObject<PlaceOrderResponse>();
                if (answer?.IsSuccess != true)
                    return TradingOperationResult.CreateError(id, answer?.Errors?.FirstOrDefault()?.ErrorMessage ?? loc._("Order not cancelled"));
                orderSymbols.TryRemove(parameters.OrderId, out _);
                PushMessage(new MessageCloseOrder { OrderId = parameters.OrderId });
                return TradingOperationResult.CreateSuccess(id, parameters.OrderId);
            }
            catch (Exception ex)
            {
                return TradingOperationResult.CreateError(id, ex.Message);
            }
        }
    }
}
