/*
 * Copies parent-account order events to follower accounts and builds the follower-side requests.
 * Order histories of the parent account update the parent portfolio and may schedule a delayed
 * force execution. When the observer reports an operation, the history is queued to
 * RequestProcessor together with a parent portfolio item clone and any group operation. Order
 * histories of a follower update that follower's portfolio and drop its order links once the order
 * is finished. Every request sent on the bot's connection is recorded in requestsHistory, and a
 * timer tick periodically flushes the histories and runs OCO linking for each follower cached in
 * dependenciesCache.
 */
using System;
using System.Linq;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using LocalCopyTradingPanel.BusinessLayer.Portfolio;
using LocalCopyTradingPanel.Misc;
using LocalCopyTradingPanel.Misc.Extensions;

namespace LocalCopyTradingPanel.BusinessLayer.Algorithms
{
    partial class PortfolioCopyTradingAlgorithm
    {
        /// <summary>
        /// Handles every order history the platform adds. A history related to the parent returns
        /// after queuing, so only the other histories are matched against each active follower.
        /// </summary>
        private void CoreOnOrdersHistoryAdded(OrderHistory orderHistory)
        {
            if (Context.IsActive is false)
            {
                return;
            }

            if (Context.IsRelatedTradingObject(orderHistory))
            {
                Logger.DebugLog(Context.ToString(), $"New order history: {orderHistory}", nameof(CoreOnOrdersHistoryAdded));

                // The parent portfolio is updated before the observer is consulted, so the item
                // cloned below already reflects this history.
                parentPortfolio.Update(orderHistory);

                // For a filled parent order, the force-execution processor runs after
                // ForceExecutingDelayMs. It cancels each follower's linked order and replaces its
                // remaining quantity with a market order.
                if (Context.Settings.ForceExecutingEnabled && orderHistory.Status == OrderStatus.Filled)
                {
                    Task.Delay(Context.Settings.ForceExecutingDelayMs)
                        .ContinueWith(_ => forceExecutionOrderProcessor.Push(() => ProcessForceExecution(orderHistory.Id)));
                }

                // The observer decides from this history which follower operation is needed. None
                // means nothing is copied.
                var requiredOperation = orderHistoryObserver.Update(orderHistory);

                Logger.DebugLog(Context.ToString(), $"Required operation: {requiredOperation}", nameof(CoreOnOrdersHistoryAdded));

                if (requiredOperation == RequiredOperation.None)
                {
                    return;
                }
                
                Logger.DebugLog(Context.ToString(), $"Push to request processor. State = {RequestProcessor.State}; Depth = {RequestProcessor.QueueDepth}", nameof(CoreOnOrdersHistoryAdded));

                // The parent item is cloned here, when the event arrives, and the clone travels
                // with the queued work; it is not looked up again when the work runs.
                var parentPortfolioItem = parentPortfolio.GetPortfolioItem(orderHistory.Symbol).Clone() as AccountPortfolioItem;
                var groupOperation = FindGroupOperation(orderHistory);

                RequestProcessor.Push(() => ProcessUpdate(requiredOperation, orderHistory, parentPortfolioItem, groupOperation));
                
                return;
            }

            // Follower-side history: this keeps that follower's own portfolio current for later
            // difference calculations.
            foreach (var dependency in Context.ActiveDependencies)
            {
                if (dependency.IsRelatedTradingObject(orderHistory))
                {
                    Logger.DebugLog(dependency.ToString(), $"New order history: {orderHistory}", nameof(CoreOnOrdersHistoryAdded));

                    GetAccountPortfolio(dependency, nameof(CoreOnOrdersHistoryAdded))?.Update(orderHistory);

                    // Once a follower order is Filled, Rejected or Cancelled, the reverse lookup
                    // finds the parent order it was copied from. The pair is then unlinked, so
                    // later parent events no longer reach that follower order.
                    if (orderHistory.Status is OrderStatus.Filled or OrderStatus.Rejected or OrderStatus.Cancelled
                        && dependency.LinkedOrders.TryGetReverse(orderHistory.Id, out var parentOrderId))
                    {
                        Logger.DebugLog(Context.ToString(), $"Unlink orders: {parentOrderId} and {orderHistory.Id}", nameof(CoreOnOrdersHistoryAdded));

                        dependency.LinkedOrders.Unlink(parentOrderId, orderHistory.Id);
                    }
                }
            }
        }

        /// <summary>
        /// Records the parameters of each request sent on the bot's own connection while it is
        /// active. Requests on other connections, including followers', are ignored.
        /// </summary>
        private void CoreOnNewRequest(object sender, RequestEventArgs e)
        {
            if (Context.IsActive == false)
            {
                return;
            }

            if (sender is not Connection connection || connection.Id != Context.ConnectionId)
            {
                return;
            }

            Logger.DebugLog(Context.ToString(), $"New request: {e.RequestParameters}", nameof(CoreOnNewRequest));

            requestsHistory.Add(e.RequestParameters);
        }
        
        /// <summary>
        /// Each counter is compared before it is incremented, so a flush happens on the 61st tick
        /// after a reset. Ticks 1 to 60 see 0 to 59; tick 61 sees 60, flushes and sets the counter
        /// back to 0.
        /// </summary>
        protected override void OnTimerCallback(object state)
        {
            base.OnTimerCallback(state);

            if (orderHistoryFlushCounter++ >= 60)
            {
                Logger.DebugLog(Context.ToString(), "Flush OrderHistoryObserver", nameof(OnTimerCallback));

                orderHistoryObserver.Flush();
                orderHistoryFlushCounter = 0;
            }

            if (requestHistoryFlushCounter++ >= 60)
            {
                Logger.DebugLog(Context.ToString(), "Flush RequestParametersHistory", nameof(OnTimerCallback));

                requestsHistory.Flush();
                requestHistoryFlushCounter = 0;
            }

            // OCO linking runs in the background with at most one batch pending. A new task starts
            // only when none exists or the previous one has completed.
            if (linkOrdersTask == null || linkOrdersTask.IsCompleted)
            {
                linkOrdersTask = Task.Run(() =>
                    {
                        OrdersLinker[] oneCancelOtherLinkers;

                        // Linkers are copied to an array under the lock, so TryLinkOrders runs
                        // without holding it while other threads add or clear cache entries.
                        lock (dependenciesCacheLocker)
                        {
                            oneCancelOtherLinkers = dependenciesCache.Values.Select(c => c.OrdersLinker).ToArray();
                        }

                        Logger.DebugLog(Context.ToString(), $"Begin link OCO task. Count = {oneCancelOtherLinkers.Length}", nameof(OnTimerCallback));

                        foreach (var linker in oneCancelOtherLinkers)
                        {
                            linker.TryLinkOrders();
                        }
                    })
                    .ContinueWith(_ => linkOrdersTask = null);
            }
        }

        /// <summary>
        /// Returns the group operation that produced the triggering order, or null when no request
        /// was recorded for it or the recorded request is not a sub-operation with a parent.
        /// ProcessUpdate uses the result to leave out followers that skip that group.
        /// </summary>
        private GroupTradingOperation FindGroupOperation(IOrder triggeredOrderHistory)
        {
            if (requestsHistory.TryGetRequestParameters(triggeredOrderHistory, out var requestParameters) is false)
            {
                return null;
            }

            Logger.DebugLog(Context.ToString(), $"Request parameters founded: {requestParameters}. Order history = {triggeredOrderHistory}", nameof(FindGroupOperation));

            if (requestParameters is not ISubTradingOperation { ParentOperation: not null } subTradingOperation)
            {
                return null;
            }

            Logger.DebugLog(Context.ToString(), $"Group operation detected: {subTradingOperation.ParentOperation}. Order history = {triggeredOrderHistory}", nameof(FindGroupOperation));

            return subTradingOperation.ParentOperation;
        }
        
        /// <summary>
        /// Returns the follower's orders linker, or null with a debug log under the caller's name.
        /// </summary>
        private OrdersLinker GetOrdersLinker(LocalCopyTradingDependency dependency, [System.Runtime.CompilerServices.CallerMemberName] string callerName = null)
        {
            var linker = GetDependencyCache(dependency, callerName)?.OrdersLinker;

            if (linker == null)
            {
                Logger.DebugLog(dependency.ToString(), $"Can't find orders linker", callerName);
            }

            return linker;
        }

        private AccountPortfolio GetAccountPortfolio(LocalCopyTradingDependency dependency, [System.Runtime.CompilerServices.CallerMemberName] string callerName = null)
        {
            var portfolio = GetDependencyCache(dependency, callerName)?.Portfolio;

            if (portfolio == null)
            {
                Logger.DebugLog(dependency.ToString(), $"Can't find account portfolio", callerName);
            }

            return portfolio;
        }

        /// <summary>
        /// Creates one cache per follower on first use, under dependenciesCacheLocker. Building a
        /// cache also populates that follower's portfolio, so the first call for a follower does
        /// that work inside the lock.
        /// </summary>
        private DependencyCache GetDependencyCache(LocalCopyTradingDependency dependency, [System.Runtime.CompilerServices.CallerMemberName] string callerName = null)
        {
            DependencyCache cache;
            
            lock (dependenciesCacheLocker)
            {
                if (dependenciesCache.TryGetValue(dependency, out cache) == false)
                {
                    dependenciesCache.Add(dependency, cache = new DependencyCache(dependency));
                }
            }

            if (cache == null)
            {
                Logger.DebugLog(dependency.ToString(), $"Can't find dependency cache", callerName);
            }

            return cache;
        }

        /// <summary>
        /// Maps a parent order id to the follower's linked order id, then looks that order up on
        /// the follower's connection. Returns false when there is no link or no such order.
        /// </summary>
        private bool TryFindOrder(LocalCopyTradingDependency dependency, string parentOrderId, out IOrder order)
        {
            order = null;

            if (dependency.LinkedOrders.TryGetDirect(parentOrderId, out var dependencyOrderId) == false)
            {
                return false;
            }

            order = Core.Instance.GetOrderById(dependencyOrderId, dependency.ConnectionId);

            return order != null;
        }

        /// <summary>
        /// Ensures the request carries an order type. When request.OrderType is null, the first
        /// type allowed on the symbol with the parent type's usage and behavior is chosen. An
        /// exception is thrown if no such type exists or the request still has no order type
        /// afterwards.
        /// </summary>
        private void ProcessOrderType(OrderRequestParameters request, OrderType parentOrderType, Symbol symbol)
        {
            if (request.OrderType == null)
            {
                var type = symbol.GetAlowedOrderTypes(parentOrderType.Usage).FirstOrDefault(ot => ot.Behavior == parentOrderType.Behavior);

                if (type == null)
                {
                    throw new Exception("Can't find order type " + parentOrderType.Id);
                }

                request.OrderTypeId = type.Id;
            }

            if (request.OrderType == null)
            {
                throw new Exception("Can't find order type " + parentOrderType.Id);
            }
        }
        
        /// <summary>
        /// Takes the smaller of the portfolio difference and the triggering order's size times
        /// QuantityMultiplier, floored to LotStep. Market orders compare positions; other types
        /// compare working order quantities. Example: parent position 4, multiplier 0.5, MinLot 1
        /// and follower position 1 give a difference of 2 - 1 = 1. The order size 4 gives 2, so the
        /// result is 1. A negative difference, where the follower holds more, passes through
        /// Math.Min unchanged.
        /// </summary>
        private double CalculateQuantityDelta(OrderHistory triggeredOrderHistory, LocalCopyTradingDependency dependency, AccountPortfolioPair portfolioPair, [System.Runtime.CompilerServices.CallerMemberName] string callerName = null)
        {
            var difference = triggeredOrderHistory.OrderType.Behavior == OrderTypeBehavior.Market
                ? GetPositionsDifference(triggeredOrderHistory, dependency, portfolioPair)
                : GetOrdersDifference(triggeredOrderHistory, dependency, portfolioPair);

            Logger.DebugLog(dependency.ToString(), $"Portfolio difference = {triggeredOrderHistory.Symbol.FormatQuantity(difference)} ({triggeredOrderHistory})", nameof(CalculateQuantityDelta));

            return Math.Min(difference, (triggeredOrderHistory.TotalQuantity * dependency.QuantityMultiplier).FloorToIncrement(triggeredOrderHistory.Symbol.LotStep));
        }

        private double GetPositionsDifference(OrderHistory triggeredOrderHistory, LocalCopyTradingDependency dependency, AccountPortfolioPair portfolioPair, [System.Runtime.CompilerServices.CallerMemberName] string callerName = null)
        {
            var parentPortfolioItem = portfolioPair.ParentPortfolioItem;
            var portfolioItem = portfolioPair.DependencyPortfolioItem;

            var symbol = triggeredOrderHistory.Symbol;

            // With no follower item the difference is 0.
            if (portfolioItem == null)
            {
                return 0;
            }

            var dependencyCurrentPositionQuantity = portfolioItem.PositionQuantity;
            var parentCurrentPositionQuantity = parentPortfolioItem.PositionQuantity;

            Logger.DebugLog(dependency.ToString(), $"Parent pos. size = {symbol.FormatQuantity(parentCurrentPositionQuantity)}, dep. pos. size = {symbol.FormatQuantity(dependencyCurrentPositionQuantity)} ({triggeredOrderHistory})", callerName);

            // The target is the parent position scaled by QuantityMultiplier and floored to
            // MinLot; the follower's current position is subtracted from it.
            return (parentCurrentPositionQuantity * dependency.QuantityMultiplier).FloorToIncrement(symbol.MinLot) - dependencyCurrentPositionQuantity;
        }

        private double GetOrdersDifference(OrderHistory triggeredOrderHistory, LocalCopyTradingDependency dependency, AccountPortfolioPair portfolioPair, [System.Runtime.CompilerServices.CallerMemberName] string callerName = null)
        {
            var parentPortfolioItem = portfolioPair.ParentPortfolioItem;
            var portfolioItem = portfolioPair.DependencyPortfolioItem;

            var symbol = triggeredOrderHistory.Symbol;
            var type = triggeredOrderHistory.OrderType.Behavior;
            var side = triggeredOrderHistory.Side;

            if (portfolioItem == null)
            {
                return 0;
            }

            // On both sides, only orders with the triggering order's behavior and side are
            // counted.
            var dependencyCurrentOrderQuantity = portfolioItem.GetOrderQuantity(type, side);
            var parentOrderCurrentOrderQuantity = parentPortfolioItem.GetOrderQuantity(type, side);

            Logger.DebugLog(dependency.ToString(), $"Parent order size = {symbol.FormatQuantity(parentOrderCurrentOrderQuantity)}, dep. order size = {symbol.FormatQuantity(dependencyCurrentOrderQuantity)} ({triggeredOrderHistory})", callerName);

            return (parentOrderCurrentOrderQuantity * dependency.QuantityMultiplier).FloorToIncrement(symbol.MinLot) - dependencyCurrentOrderQuantity;
        }

        /// <summary>
        /// Builds a place request for the follower from the triggering history, with the follower's
        /// symbol, account, quantity and sending source.
        /// </summary>
        private PlaceOrderRequestParameters PreparePlaceOrderRequest(OrderHistory triggeredOrderHistory, LocalCopyTradingDependency dependency, Symbol symbol, double quantity, bool isAggressive)
        {
            var request = new PlaceOrderRequestParameters(triggeredOrderHistory)
            {
                Symbol = symbol,
                Account = dependency.Account,
                OrderTypeId = triggeredOrderHistory.OrderTypeId,
                Quantity = quantity,
                SendingSource = GetSendingSource(),
            };

            // A parent order that is already filled is copied as a market order when the follower
            // symbol allows one. Otherwise the parent's type id stays.
            if (triggeredOrderHistory.Status == OrderStatus.Filled)
            {
                var marketOrder = symbol.GetAlowedOrderTypes(OrderTypeUsage.Order).FirstOrDefault(ot => ot.Behavior == OrderTypeBehavior.Market);

                if (marketOrder != null)
                {
                    request.OrderTypeId = marketOrder.Id;
                }
            }

            ProcessOrderType(request, triggeredOrderHistory.OrderType, symbol);

            // Stop-loss and take-profit items are cleared, so brackets are not copied with the
            // order.
            request.StopLossItems?.Clear();
            request.TakeProfitItems?.Clear();

            // Additional parameters from the original parent request are applied. In the
            // aggressive case a non-market order also takes that request's execution price.
            if (requestsHistory.TryGetRequestParameters(triggeredOrderHistory, out var triggeredrequestParameters))
            {
                if (triggeredrequestParameters is OrderRequestParameters orderRequest)
                {
                    UpdateAdditionalParameters(orderRequest, request);

                    if (isAggressive && request.OrderType.Behavior != OrderTypeBehavior.Market)
                    {
                        request.SetExecutionPrice(orderRequest.GetExecutionPrice());
                    }
                }
            }

            // When the parent order has a position id, the request targets a follower position on
            // the same symbol and account with the opposite side. PositionId becomes null if no
            // such position exists.
            if (string.IsNullOrEmpty(triggeredOrderHistory.PositionId) == false)
            {
                var targetPosition = dependency.Connection.BusinessObjects.Positions.FirstOrDefault(p => p.Symbol.IsSameAs(symbol) && p.Account.Equals(dependency.Account) && p.Side != triggeredOrderHistory.Side);
                request.PositionId = targetPosition?.Id;
            }

            RoundPricesToTickSize(request);

            return request;
        }

        /// <summary>
        /// Builds a modify request for the follower's linked order, keeping its id, symbol,
        /// position, group and order type and setting the new quantity. In the aggressive case the
        /// price comes from the triggering history, but only when the original request was found.
        /// </summary>
        private ModifyOrderRequestParameters PrepareModifyOrderRequest(OrderHistory triggeredOrderHistory, LocalCopyTradingDependency dependency, IOrder order, double quantity, bool isAggressive)
        {
            var request = new ModifyOrderRequestParameters(triggeredOrderHistory)
            {
                OrderId = order.Id,
                Symbol = order.Symbol,
                Account = dependency.Account,
                PositionId = order.PositionId,
                GroupId = order.GroupId,
                Quantity = quantity,
                OrderTypeId = order.OrderTypeId,
                SendingSource = GetSendingSource(),
            };

            ProcessOrderType(request, triggeredOrderHistory.OrderType, order.Symbol);

            request.StopLossItems?.Clear();
            request.TakeProfitItems?.Clear();

            if (requestsHistory.TryGetRequestParameters(triggeredOrderHistory, out var triggeredrequestParameters))
            {
                if (triggeredrequestParameters is OrderRequestParameters orderRequest)
                {
                    UpdateAdditionalParameters(orderRequest, request);

                    if (isAggressive)
                    {
                        request.SetExecutionPrice(triggeredOrderHistory.GetExecutionPrice());
                    }
                }
            }

            RoundPricesToTickSize(request);

            return request;
        }
    }
}
