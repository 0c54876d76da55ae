/*
 * Carries out copied operations on follower accounts. ProcessUpdate runs on RequestProcessor and
 * filters the active followers by group operation. For each follower, in parallel, it maps the
 * symbol, clones that follower's portfolio item and dispatches to PlaceOrder, ModifyOrder,
 * CancelOrder or LinkOCOOrders. These send synchronous requests with a five-second timeout after
 * waiting on the connection limitation, throw on failure, and keep dependency.LinkedOrders in step
 * so later parent events find the follower order. Force execution runs separately on the buffered
 * processor and replaces a follower's linked order with a market order.
 */
using System;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Threading;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins;
using LocalCopyTradingPanel.BusinessLayer.Logging;
using LocalCopyTradingPanel.BusinessLayer.Portfolio;
using LocalCopyTradingPanel.Misc;
using LocalCopyTradingPanel.Misc.Extensions;

namespace LocalCopyTradingPanel.BusinessLayer.Algorithms
{
    partial class PortfolioCopyTradingAlgorithm
    {
        /// <summary>
        /// Per-follower state kept in dependenciesCache: the OCO linker and the follower's
        /// portfolio. The portfolio is populated on construction, with or without existing
        /// positions according to the parent settings. Dispose releases both.
        /// </summary>
        private sealed class DependencyCache : IDisposable
        {
            public OrdersLinker OrdersLinker { get; }
            public AccountPortfolio Portfolio { get; }

            public DependencyCache(ICopyTradingDependencyContext context)
            {
                OrdersLinker = new OrdersLinker(context);

                Portfolio = new AccountPortfolio(context);
                Portfolio.Populate(context.ParentContext.Settings.IncludeExistingPositionsEnabled);
            }

            public void Dispose()
            {
                OrdersLinker?.Dispose();
                Portfolio?.Dispose();
            }
        }

        /// <summary>
        /// Pair passed to the quantity calculations. It holds the parent item cloned when the event
        /// arrived and the follower item cloned when processing began.
        /// </summary>
        private sealed class AccountPortfolioPair
        {
            public AccountPortfolioItem ParentPortfolioItem { get; init; }
            public AccountPortfolioItem DependencyPortfolioItem { get; init; }
        }
        
        /// <summary>
        /// Entry point queued by CoreOnOrdersHistoryAdded. Without a group operation every active
        /// follower is processed; with one, followers for which IsSkipGroupOperationRequired is
        /// true are left out. Parallel.ForEach returns only after every follower has finished.
        /// </summary>
        private void ProcessUpdate(RequiredOperation requiredOperation, OrderHistory triggeredOrderHistory, AccountPortfolioItem parentPortfolioItem, GroupTradingOperation groupOperation)
        {
            Logger.DebugLog(Context.ToString(), "Begin process...", nameof(ProcessUpdate));

            var dependenciesToProcess = Context.ActiveDependencies
                .Where(d => groupOperation == null || d.IsSkipGroupOperationRequired(groupOperation) is false)
                .ToList();

            Logger.DebugLog(Context.ToString(), $"Dependencies to process: {string.Join(", ", dependenciesToProcess.Select(d => d.ToString()))}", nameof(ProcessUpdate));

            if (dependenciesToProcess.Count > 0)
            {
                Parallel.ForEach(dependenciesToProcess, ParallelOptions, (dependency, _) =>
                {
                    // A follower without a mapped symbol, or without a portfolio item for that
                    // symbol, is logged and gets no request.
                    if (dependency.TryFindSimilarSymbol(triggeredOrderHistory.Symbol, out var mappedSymbol, nameof(ProcessUpdate)) is false)
                    {
                        Logger.DebugLog(dependency.ToString(), $"Can't find mapped symbol for {triggeredOrderHistory.Symbol}" , nameof(ProcessUpdate));
                        return;
                    }

                    if (GetAccountPortfolio(dependency, nameof(ProcessUpdate))?.GetPortfolioItem(mappedSymbol)?.Clone() is not AccountPortfolioItem dependencyPortfolioItem)
                    {
                        Logger.DebugLog(dependency.ToString(), $"Can't find portfolio item for symbol {mappedSymbol}", nameof(ProcessUpdate));
                        return;
                    }

                    var portfolioPair = new AccountPortfolioPair
                    {
                        ParentPortfolioItem = parentPortfolioItem, 
                        DependencyPortfolioItem = dependencyPortfolioItem, 
                    };

                    ProcessUpdate(requiredOperation, triggeredOrderHistory, dependency, portfolioPair);
                });
            }
            else
            {
                Logger.DebugLog(Context.ToString(), $"dependenciesToProcess is empty", nameof(ProcessUpdate));
            }

            Logger.DebugLog(Context.ToString(), "End process.", nameof(ProcessUpdate));
        }

        /// <summary>
        /// Dispatches one follower's operation. Exceptions from the handlers, including those
        /// raised for failed request results, stop here and are logged as errors, so other
        /// followers continue.
        /// </summary>
        private void ProcessUpdate(RequiredOperation requiredOperation, OrderHistory triggeredOrderHistory, LocalCopyTradingDependency dependency, AccountPortfolioPair portfolioPair)
        {
            try
            {
                Logger.DebugLog(dependency.ToString(), $"Begin: {requiredOperation}, {triggeredOrderHistory}", nameof(ProcessUpdate));

                switch (requiredOperation)
                {
                    case RequiredOperation.PlaceOrder:
                        PlaceOrder(triggeredOrderHistory, dependency, portfolioPair, false);
                        break;

                    case RequiredOperation.PlaceOrderAggressive:
                        PlaceOrder(triggeredOrderHistory, dependency, portfolioPair, true);
                        break;

                    case RequiredOperation.ModifyOrder:
                        ModifyOrder(triggeredOrderHistory, dependency, portfolioPair, false);
                        break;

                    case RequiredOperation.ModifyToAggressiveZone:
                        ModifyOrder(triggeredOrderHistory, dependency, portfolioPair, true);
                        break;

                    case RequiredOperation.CancelOrder:
                        CancelOrder(triggeredOrderHistory, dependency);
                        break;

                    case RequiredOperation.LinkOrders:
                        LinkOCOOrders(triggeredOrderHistory, dependency);
                        break;
                }
            }
            catch (Exception ex)
            {
                Logger.LogError(dependency.ToString(), ex.GetFullMessageRecursive());
            }
            finally
            {
                Logger.DebugLog(dependency.ToString(), $"End: {requiredOperation}, {triggeredOrderHistory}", nameof(ProcessUpdate));
            }
        }

        /// <summary>
        /// Places the follower copy of a parent order. When the recorded parent request was a
        /// close-position request, it closes part of a follower position instead.
        /// </summary>
        private void PlaceOrder(OrderHistory triggeredOrderHistory, LocalCopyTradingDependency dependency, AccountPortfolioPair portfolioPair, bool isAggressive)
        {
            // check if we have not processed this order already when fast executions occurred
            if (dependency.LinkedOrders.TryGetDirect(triggeredOrderHistory.Id, out var linkedOrderId))
            {
                Logger.DebugLog(dependency.ToString(), $"Order already linked: {triggeredOrderHistory.Id} and {linkedOrderId}. Placing will be skipped", nameof(PlaceOrder));
                return;
            }

            if (dependency.TryFindSimilarSymbol(triggeredOrderHistory.Symbol, out var symbol, nameof(PlaceOrder)) is false)
            {
                throw new Exception("Can't find symbol " + triggeredOrderHistory.Symbol.Name);
            }

            double quantityDelta;
            // In Multiplier mode the size follows the portfolio difference. In other modes it is
            // computed from the parent order's parameters for the follower symbol and account.
            if (dependency.QuantityMode == LocalCopyTradingQuantityMode.Multiplier)
            {
                quantityDelta = CalculateQuantityDelta(triggeredOrderHistory, dependency, portfolioPair);
            }
            else
            {
                quantityDelta = new PlaceOrderRequestParameters(triggeredOrderHistory).CalculateQuantity(symbol, dependency.Account);
            }

            // An aggressive placement discards the value above and uses the full position
            // difference.
            if (isAggressive)
            {
                quantityDelta = GetPositionsDifference(triggeredOrderHistory, dependency, portfolioPair);
            }

            Logger.DebugLog(dependency.ToString(), $"QuantityDelta = {symbol.FormatQuantity(quantityDelta)} ({triggeredOrderHistory})", nameof(PlaceOrder));

            // A zero delta stops here only when the parent order has a positive total quantity.
            if (quantityDelta == 0 && triggeredOrderHistory.TotalQuantity > 0)
            {
                return;
            }
            
            if (requestsHistory.TryGetRequestParameters(triggeredOrderHistory, out var triggeredrequestParameters))
            {
                if (triggeredrequestParameters is ClosePositionRequestParameters closePositionRequest)
                {
                    Logger.DebugLog(dependency.ToString(), $"Close position request founded: {closePositionRequest} ({triggeredOrderHistory})", nameof(PlaceOrder));

                    // The follower position to close is the one on the follower symbol with the
                    // side of the parent's closed position. Without it, nothing is sent.
                    if (TryFindPosition(dependency, symbol, closePositionRequest.Position.Side, out var position) == false)
                    {
                        Logger.DebugLog(dependency.ToString(), $"Can't find position for close position request: {closePositionRequest} ({triggeredOrderHistory})", nameof(PlaceOrder));
                        return;
                    }

                    if (dependency.QuantityMode == LocalCopyTradingQuantityMode.Multiplier
                        && closePositionRequest.Position != null)
                    {
                        // The coefficient is 1 when the close quantity equals the position
                        // quantity; otherwise it is close / (close + position quantity). Example:
                        // the parent closes 2 with Position.Quantity 6, giving 2 / 8 = 0.25, so a
                        // follower position of 4 closes 1, rounded to LotStep. Outside Multiplier
                        // mode the earlier delta is kept.
                        var coefficient = Math.Abs(closePositionRequest.CloseQuantity - closePositionRequest.Position.Quantity) < double.Epsilon
                            ? 1.0
                            : closePositionRequest.CloseQuantity / (closePositionRequest.CloseQuantity + closePositionRequest.Position.Quantity);

                        quantityDelta = (position.Quantity * coefficient).RoundToIncrement(symbol.LotStep);

                        Logger.DebugLog(dependency.ToString(), $"Recalculate quantity to close. Parent closed qty = {closePositionRequest.CloseQuantity}. Parent remaining qty = {closePositionRequest.Position.Quantity}. Quantity delta = {quantityDelta} ({triggeredOrderHistory})", nameof(PlaceOrder));
                    }

                    var closeRequest = new ClosePositionRequestParameters
                    {
                        Position = position,
                        CloseQuantity = Math.Abs(quantityDelta),
                        SendingSource = GetSendingSource()
                    };

                    // Waits on the connection's limitation for this request type before sending,
                    // honouring the request's cancellation token.
                    position.Symbol.Connection.Limitation?.Wait(closeRequest.Type, closeRequest.CancellationToken);

                    Logger.DebugLog(dependency.ToString(), $"Close position = {closeRequest} ({triggeredOrderHistory})", nameof(PlaceOrder));

                    var closeResult = Core.Instance.TryClosePositionSynchronously(closeRequest, TimeSpan.FromSeconds(5));

                    // The close request is sent with a 5-second timeout. A failed close is not
                    // retried, but it is raised.
                    if (closeResult.Status != TradingOperationResultStatus.Success)
                    {
                        throw new InvalidOperationException(closeResult.Message);
                    }

                    return; // if trigger operation is closePosition - we must rely on it and not use any other logic
                }
            }

            // The request is sent with the absolute delta, so a negative difference still produces
            // a positive quantity.
            var request = PreparePlaceOrderRequest(triggeredOrderHistory, dependency, symbol, Math.Abs(quantityDelta), isAggressive);

            dependency.Connection.Limitation?.Wait(request.Type, request.CancellationToken);

            Logger.DebugLog(dependency.ToString(), $"Place order = {request} ({triggeredOrderHistory})", nameof(PlaceOrder));

            var result = Core.Instance.TryPlaceOrderSynchronously(request, TimeSpan.FromSeconds(5), out var placedOrder);

            if (result.Status != TradingOperationResultStatus.Success)
            {
                throw new LocalCopyTradingException(result.Message, request);
            }

            Logger.DebugLog(dependency.ToString(), $"Placed order = {placedOrder?.ToString() ?? "NULL"}", nameof(PlaceOrder));

            // The follower order id comes from the result, or from the returned order when the
            // result has none. Linking it to the parent id lets later modify, cancel and
            // force-execute steps find it.
            var placedOrderId = result.OrderId;
            if (string.IsNullOrEmpty(placedOrderId) && placedOrder != null)
            {
                placedOrderId = placedOrder.Id;
            }

            Logger.DebugLog(dependency.ToString(), $"Link orders: {triggeredOrderHistory.Id} and {placedOrderId} ({triggeredOrderHistory})", nameof(PlaceOrder));

            dependency.LinkedOrders.Link(triggeredOrderHistory.Id, placedOrderId);

            Logger.LogTrading(dependency.Connection?.Name, $"{LocalCopyTradingDependency.FormatRequest(request)} from {triggeredOrderHistory.Symbol.Connection.Name} ({request.Format()})");

            // Orders that belong to a parent group also schedule OCO linking for this follower.
            if (string.IsNullOrEmpty(triggeredOrderHistory.GroupId) == false)
            {
                LinkOCOOrders(triggeredOrderHistory, dependency);
            }
        }
        
        /// <summary>
        /// Copies a parent modification to the linked follower order, or places a new follower
        /// order when none is linked.
        /// </summary>
        private void ModifyOrder(OrderHistory triggeredOrderHistory, LocalCopyTradingDependency dependency, AccountPortfolioPair portfolioPair, bool isAggressive)
        {
            if (dependency.TryFindSimilarSymbol(triggeredOrderHistory.Symbol, out var symbol, nameof(ModifyOrder)) is false)
            {
                throw new Exception("Can't find symbol " + triggeredOrderHistory.Symbol.Name);
            }

            double quantityDelta;
            if (dependency.QuantityMode == LocalCopyTradingQuantityMode.Multiplier)
            {
                quantityDelta = CalculateQuantityDelta(triggeredOrderHistory, dependency, portfolioPair);
            }
            else
            {
                quantityDelta = new PlaceOrderRequestParameters(triggeredOrderHistory).CalculateQuantity(symbol, dependency.Account);
            }

            Logger.DebugLog(dependency.ToString(), $"QuantityDelta = {symbol.FormatQuantity(quantityDelta)} ({triggeredOrderHistory})", nameof(ModifyOrder));

            if (TryFindOrder(dependency, triggeredOrderHistory.Id, out var order) && order != null)
            {
                // In Multiplier mode the delta is added to the follower order's current size: a
                // follower order of 3 with a delta of -1 becomes 2. In other modes the computed
                // quantity replaces the size.
                var quantity = dependency.QuantityMode == LocalCopyTradingQuantityMode.Multiplier ? order.TotalQuantity + quantityDelta : quantityDelta;

                // An aggressive modification sizes the order to the absolute position difference.
                if (isAggressive)
                {
                    quantity = Math.Abs(GetPositionsDifference(triggeredOrderHistory, dependency, portfolioPair));
                }

                Logger.DebugLog(dependency.ToString(), $"Order quantity = {symbol.FormatQuantity(quantity)} ({triggeredOrderHistory})", nameof(ModifyOrder));

                // A non-positive quantity cancels the follower order instead of modifying it.
                if (quantity <= 0)
                {
                    CancelOrder(triggeredOrderHistory, dependency);
                    return;
                }

                var request = PrepareModifyOrderRequest(triggeredOrderHistory, dependency, order, quantity, isAggressive);

                dependency.Connection.Limitation?.Wait(request.Type, request.CancellationToken);

                Logger.DebugLog(dependency.ToString(), $"Modify order = {request} ({triggeredOrderHistory})", nameof(ModifyOrder));

                var result = Core.Instance.TryModifyOrderSynchronously(request, TimeSpan.FromSeconds(5), out var modifiedOrder);

                if (result.Status != TradingOperationResultStatus.Success)
                {
                    throw new InvalidOperationException(result.Message);
                }

                var modifiedOrderId = result.OrderId;

                if (string.IsNullOrEmpty(modifiedOrderId) && modifiedOrder != null)
                {
                    modifiedOrderId = modifiedOrder.Id;
                }

                // The link moves from the old follower order id to the id the modify returned, so
                // the next parent event reaches the current follower order.
                if (string.IsNullOrEmpty(triggeredOrderHistory.Id) == false && string.IsNullOrEmpty(modifiedOrderId) == false)
                {
                    Logger.DebugLog(dependency.ToString(), $"Unlink orders: {triggeredOrderHistory.Id} and {order.Id}", nameof(ModifyOrder));

                    dependency.LinkedOrders.Unlink(triggeredOrderHistory.Id, order.Id);

                    Logger.DebugLog(dependency.ToString(), $"Link orders: {triggeredOrderHistory.Id} and {modifiedOrderId}", nameof(ModifyOrder));

                    dependency.LinkedOrders.Link(triggeredOrderHistory.Id, modifiedOrderId);
                }

                Logger.LogTrading(dependency.Connection?.Name, $"{LocalCopyTradingDependency.FormatRequest(request)} according to {triggeredOrderHistory.Symbol.Connection.Name} ({request.Format()})");
            }
            else
            {
                // Without a linked order, a non-aggressive modify places a new order only for a
                // positive delta.
                if (isAggressive is false && quantityDelta <= 0)
                {
                    return;
                }

                PlaceOrder(triggeredOrderHistory, dependency, portfolioPair, isAggressive);
            }
        }
        
        /// <summary>
        /// Cancels the follower copy of a cancelled parent order. When the parent cancel came from
        /// a cancel-all request, the matching cancel-all is repeated on the follower instead.
        /// </summary>
        private void CancelOrder(OrderHistory triggeredOrderHistory, LocalCopyTradingDependency dependency)
        {
            RequestParameters requestParameters;

            // Local function reading requestParameters, which the history lookup below assigns
            // before the call.
            bool TryHandleGroupRequest()
            {
                switch (requestParameters)
                {
                    case CancelAllOpenOrdersRequests.CancelAllOpenOrdersOnSymbolRequest request:
                        HandleCancelAllOpenOrdersOnSymbolRequest(dependency, request);
                        return true;

                    case CancelAllOpenOrdersRequests.CancelAllOpenOrdersOnAccountRequest request:
                        HandleCancelAllOpenOrdersOnAccountRequest(dependency, request);
                        return true;

                    case CancelAllOpenOrdersRequests.CancelAllOpenOrdersOnSymbolAndAccountRequest request:
                        HandleCancelAllOpenOrdersOnSymbolAndAccountRequest(dependency, request);
                        return true;
                    
                    default:
                        return false;
                }
            }

            // Without a linked follower order nothing is cancelled, even for a cancel-all request.
            if (TryFindOrder(dependency, triggeredOrderHistory.Id, out var order) is false || order is null)
            {
                Logger.DebugLog(dependency.ToString(), $"Can't find linked order ({triggeredOrderHistory})", nameof(CancelOrder));
                return;
            }

            Logger.DebugLog(dependency.ToString(), $"Unlink orders: {triggeredOrderHistory.Id} and {order.Id}", nameof(CancelOrder));

            // The link is removed before the cancel is sent, so a failed cancel still leaves the
            // pair unlinked.
            dependency.LinkedOrders.Unlink(triggeredOrderHistory.Id, order.Id);

            if (requestsHistory.TryGetRequestParameters(triggeredOrderHistory, out requestParameters))
            {
                Logger.DebugLog(dependency.ToString(), $"Request founded: {requestParameters} ({triggeredOrderHistory.Id})", nameof(CancelOrder));

                // One cancel-all on the parent produces an event per cancelled order. The follower
                // and request id recorded here make sure each follower repeats the group cancel only once.
                lock (handledGroupedRequest)
                {
                    if (handledGroupedRequest.Contains((dependency, requestParameters.RequestId)))
                    {
                        Logger.DebugLog(dependency.ToString(), $"Request already handled: {requestParameters} ({triggeredOrderHistory.Id})", nameof(CancelOrder));
                        return;
                    }
                }
                
                // The pair is recorded only after a group handler has run. Requests that are not
                // cancel-all fall through to a single-order cancel.
                if (TryHandleGroupRequest())
                {
                    lock (handledGroupedRequest)
                        handledGroupedRequest.Add((dependency, requestParameters.RequestId));
                    return;
                }
            }

            var request = new CancelOrderRequestParameters
            {
                Order = order as Order,
                SendingSource = GetSendingSource()
            };

            dependency.Connection.Limitation?.Wait(request.Type, request.CancellationToken);

            Logger.DebugLog(dependency.ToString(), $"Cancel order = {request} ({triggeredOrderHistory})", nameof(CancelOrder));

            var result = Core.Instance.TryCancelOrderSynchronously(request, TimeSpan.FromSeconds(5));

            if (result.Status != TradingOperationResultStatus.Success)
            {
                throw new InvalidOperationException(result.Message);
            }

            Logger.LogTrading(dependency.Connection?.Name, $"{LocalCopyTradingDependency.FormatRequest(request)} according to {triggeredOrderHistory.Symbol.Connection.Name} ({order.Format()})");
        }

        /// <summary>
        /// Hands the parent group id to the follower's orders linker through ScheduleLinking.
        /// Returns at once when the parent order has no group.
        /// </summary>
        private void LinkOCOOrders(OrderHistory triggeredOrderHistory, LocalCopyTradingDependency dependency)
        {
            if (string.IsNullOrEmpty(triggeredOrderHistory.GroupId))
            {
                return;
            }

            GetOrdersLinker(dependency, nameof(LinkOCOOrders))
                .ScheduleLinking(triggeredOrderHistory.GroupId);
        }

        /// <summary>
        /// Runs force execution for every active follower in parallel and blocks until all of them
        /// have finished.
        /// </summary>
        private void ProcessForceExecution(string parentOrderId)
        {
            Parallel.ForEachAsync(Context.ActiveDependencies, ParallelOptions, (dependency, _) =>
                {
                    ProcessForceExecution(parentOrderId, dependency);
                    return ValueTask.CompletedTask;
                })
                .GetResultWithoutContextCapturing();
        }

        /// <summary>
        /// Cancels the follower order linked to the filled parent order. If that order still had
        /// remaining quantity, a market order for it is placed on the follower account. Each
        /// failure is logged and ends the attempt without throwing.
        /// </summary>
        private void ProcessForceExecution(string parentOrderId, LocalCopyTradingDependency dependency)
        {
            if (TryFindOrder(dependency, parentOrderId, out var order) is false || order == null)
            {
                Logger.DebugLog(dependency.Connection?.Name, $"Force execute failed. Can't find linked order for ({parentOrderId})");
                return;
            }

            Logger.LogTrading(dependency.Connection?.Name, "Try to force execute...");

            var cancelResult = Core.Instance.CancelOrder(order, GetSendingSource());
            
            if (cancelResult.Status != TradingOperationResultStatus.Success)
            {
                Logger.LogError(dependency.Connection?.Name, $"Force execute failed. Can't cancel existing order. Reason: {cancelResult.Message}");
                return;
            }

            // RemainingQuantity is read from the order object after the cancel has succeeded. A
            // non-positive value leaves nothing to replace.
            if (order.RemainingQuantity <= 0)
            {
                Logger.LogError(dependency.Connection?.Name, $"Force execute failed. Remaining quantity = {order.Symbol.FormatQuantity(order.RemainingQuantity)}");
                return;
            }

            var marketOrderType = order.Symbol.GetAlowedOrderTypes(OrderTypeUsage.Order).FirstOrDefault(ot => ot.Behavior == OrderTypeBehavior.Market);

            if (marketOrderType == null)
            {
                Logger.LogError(dependency.Connection?.Name, $"Force execute failed. Can't find market order type");
                return;
            }

            var request = new PlaceOrderRequestParameters(order)
            {
                OrderTypeId = marketOrderType.Id,
                Quantity = order.RemainingQuantity,
                SendingSource = GetSendingSource(),
            };

            // Market-type settings are built from the request with quantity shown in lots, updated
            // with the request's existing additional parameters, and stored back on the request.
            var settings = (marketOrderType.GetOrderSettings(request, new FormatSettings { DisplayQuantityInLots = true }));
            settings.UpdateValues(request.AdditionalParameters);
            request.AdditionalParameters = settings;

            var placeResult = Core.Instance.PlaceOrder(request);

            if (placeResult.Status != TradingOperationResultStatus.Success)
            {
                Logger.LogError(dependency.Connection?.Name, $"Force execute failed. Place market order error: {placeResult.Message}");
                return;
            }

            Logger.LogTrading(dependency.Connection?.Name, $"Force execute successfully");
        }
    }
}
