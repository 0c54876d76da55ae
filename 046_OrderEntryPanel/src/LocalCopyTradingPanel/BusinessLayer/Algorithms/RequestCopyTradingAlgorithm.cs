/*
 * Copies trading activity from the bot's parent account onto the account of each active
 * dependency. It subscribes to the parent connection's request events and notes each request when
 * it starts. When a request has been performed, it queues the request on RequestProcessor, picks
 * the dependencies that should receive it, and runs a per-dependency handler for each of them in
 * parallel. Each handler clones the request, maps it onto the dependency's symbol, account and
 * order type, rescales quantities and brackets, and sends it through Core.Instance. A lazily
 * created CopyTradingSynchronizer per dependency stores the links between parent and mirrored
 * order ids that later modify, cancel and OCO requests rely on. Core order events keep order
 * states current and, when post-synchronization is on, schedule a debounced full state
 * synchronization.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Threading;
using System.Threading.Tasks;
using LocalCopyTradingPanel.BusinessLayer.Synchronization;
using LocalCopyTradingPanel.Misc;
using LocalCopyTradingPanel.Misc.Extensions;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins;

namespace LocalCopyTradingPanel.BusinessLayer.Algorithms
{
    /// <summary>
    /// Inherits <see cref="CopyTradingAlgorithm"/>. 
    ///  Who reproducing orders, when original_account form placing request
    /// </summary>
    internal class RequestCopyTradingAlgorithm : CopyTradingAlgorithm
    {
        /// <summary>
        /// Replaced each time a delayed post-synchronization is scheduled, and the previous one is
        /// cancelled, so only the newest schedule can run; guarded by synchronizationLocker.
        /// </summary>
        private CancellationTokenSource synchronizationDelayTokenSource;
        private readonly object synchronizationLocker;
        /// <summary>
        /// Pairs parent requests (BeginRequest when raised, EndRequest after processing) and full
        /// synchronizations (TryBeginSynchronization / EndSynchronization), so both share one
        /// coordinator.
        /// </summary>
        private readonly CopyTradingThreadsSynchronizer threadsSynchronizer;
        /// <summary>
        /// Parent order execution price captured before a modify request is performed, keyed by
        /// RequestId, so the mirrored order can still be matched by its pre-modification price once
        /// the parent price has changed.
        /// </summary>
        private readonly IDictionary<long, double> originalOrderPriceCache;
        /// <summary>
        /// One synchronizer per dependency, created on first use by GetSynchronizer; it holds the
        /// parent-to-mirrored order links for that dependency.
        /// </summary>
        private readonly Dictionary<LocalCopyTradingDependency, CopyTradingSynchronizer> synchronizerCache;
        /// <summary>
        /// Every access to synchronizerCache, including enumeration, is taken under this lock
        /// because order events, timer callbacks and parallel request handlers reach the cache from
        /// different threads.
        /// </summary>
        private readonly object synchronizerCacheLocker;

        /// <inheritdoc />
        public override Connection ParentConnection
        {
            // Moves both event handlers from the old connection to the new one; the unsubscribe
            // must happen before the base setter replaces ParentConnection, or the old handlers
            // could no longer be reached.
            set
            {
                // Returning on the same value avoids a second subscription, which would make every
                // parent request be copied twice.
                if (ParentConnection == value)
                    return;

                if (ParentConnection != null)
                {
                    ParentConnection.NewRequest -= ConnectionOnNewRequest;
                    ParentConnection.NewPerformedRequest -= ConnectionOnNewPerformedRequest;
                }

                base.ParentConnection = value;

                if (ParentConnection != null)
                {
                    ParentConnection.NewRequest += ConnectionOnNewRequest;
                    ParentConnection.NewPerformedRequest += ConnectionOnNewPerformedRequest;
                }
            }
        }

        public RequestCopyTradingAlgorithm(ICopyTradingBotContext context) : base(context)
        {
            threadsSynchronizer = new CopyTradingThreadsSynchronizer(context.Logger);
            originalOrderPriceCache = new Dictionary<long, double>();
            synchronizationLocker = new object();

            synchronizerCache = new Dictionary<LocalCopyTradingDependency, CopyTradingSynchronizer>();
            synchronizerCacheLocker = new object();
        }

        /// <inheritdoc />
        public override void Initialize()
        {
            // These Core-wide subscriptions are undone in Dispose; they feed order state and the
            // synchronizers regardless of which connection is the parent.
            base.Initialize();

            Core.Instance.OrderAdded += CoreOnOrderAdded;
            Core.Instance.OrderRemoved += CoreOnOrderRemoved;
            Core.Instance.OrdersHistoryAdded += CoreOnOrdersHistoryAdded;
        }

        /// <inheritdoc />
        public override void OnActiveChanged()
        {
            base.OnActiveChanged();

            // Activation with post-synchronization asks the user first; declining deactivates the
            // bot, and accepting runs a full synchronization that also includes positions.
            if (Context.IsActive)
            {
                if (Context.Settings.PostSynchronizationEnabled)
                {
                    Application.Instance.Notifications.ShowConfirmation(
                        "All positions and orders will be synchronized due to bot settings. Are you sure you want to continue?",
                        result =>
                        {
                            // A dismissed dialog (None) counts as a refusal, so only an explicit
                            // positive answer keeps the bot active.
                            if (result is MessageBoxResult.No or MessageBoxResult.Cancel or MessageBoxResult.None)
                            {
                                OnDeactivationRequired();
                            }
                            else
                            {
                                // Runs on the thread pool so the confirmation callback does not
                                // block while every dependency is synchronized.
                                Task.Run(() => TrySynchronizeState(true));
                            }
                        });
                }
            }
            else
            {
                // Deactivation clears the stored relations of each synchronizer created so far;
                // dependencies without a synchronizer have nothing to clear.
                lock (synchronizerCacheLocker)
                {
                    foreach (var (key, value) in synchronizerCache)
                    {
                        value.ClearRelations();
                    }
                }
            }
        }

        /// <inheritdoc />
        public override void Dispose()
        {
            base.Dispose();

            Core.Instance.OrderAdded -= CoreOnOrderAdded;
            Core.Instance.OrderRemoved -= CoreOnOrderRemoved;
            Core.Instance.OrdersHistoryAdded -= CoreOnOrdersHistoryAdded;
        }

        /// <summary>
        /// Returns false only when TryBeginSynchronization refuses, which happens when another
        /// synchronization is already in progress; a run that throws is logged and still reports
        /// true, so the post-synchronization retry in CoreOnOrdersHistoryAdded does not loop on
        /// errors.
        /// </summary>
        private bool TrySynchronizeState(bool syncPositions = false)
        {
            try
            {
                if (!threadsSynchronizer.TryBeginSynchronization())
                    return false;

                Logger.LogTrading(ParentConnection?.Name, "Synchronize dependencies...", nameof(TrySynchronizeState));

                // Synchronizes all active dependencies in parallel with the base ParallelOptions
                // and blocks until every one has finished; an exception from any dependency
                // surfaces here and is handled by the catch below.
                Parallel.ForEachAsync(Context.ActiveDependencies, ParallelOptions, (dependency, _) =>
                {
                    TrySynchronizeState(dependency, syncPositions);
                    return ValueTask.CompletedTask;
                }).GetResultWithoutContextCapturing();

                Logger.LogTrading(ParentConnection?.Name, "Dependencies synchronization completed", nameof(TrySynchronizeState));
            }
            catch (Exception e)
            {
                Logger.LogError(ParentConnection?.Name, e.GetMessageRecursive(), callerName: nameof(TrySynchronizeState));
            }
            finally
            {
                threadsSynchronizer.EndSynchronization();
            }

            return true;
        }

        /// <summary>
        /// Helps to synchronize order manually (synchronization on attaching is just for filled positions).
        /// </summary>
        public void SynchronizeOrder(
            LocalCopyTradingDependency dependency,
            IOrder order,
            double quantity,
            bool omitQuantityCalculation,
            out string resultId)
        {
            // Removing the id from ExistingOrdersCache means later modify and cancel requests for
            // this parent order are no longer skipped by ProcessPerformedRequest.
            Context.ExistingOrdersCache.Remove(order.Id);

            // The parameters are rebuilt from the existing parent order with the caller's
            // quantity, and a synthetic success result carries the parent order id, so
            // HandlePlaceOrderRequest links the new mirrored order to that parent order.
            var parameters = new PlaceOrderRequestParameters(order)
            {
                Quantity = quantity
            };

            var result = TradingOperationResult.CreateSuccess(parameters.RequestId, order.Id);

            // Called directly instead of through HandleRequest, so it bypasses InvokeSynchronously
            // and any exception reaches the caller; resultId receives the placed or already linked
            // order id.
            HandlePlaceOrderRequest(dependency, parameters, result, omitQuantityCalculation, out resultId);
        }

        /// <summary>
        /// Delegates the whole per-dependency synchronization to the dependency's synchronizer; the
        /// logs record the quantity mode and multiplier used for the run.
        /// </summary>
        private void TrySynchronizeState(LocalCopyTradingDependency dependency, bool syncPositions = false)
        {
            Logger.DebugLog(dependency.ToString(), $"Begin. {dependency.QuantityMode} {dependency.QuantityMultiplier}", nameof(TrySynchronizeState));
            GetSynchronizer(dependency, nameof(TrySynchronizeState)).TrySynchronizeState(dependency, Context, syncPositions);
            Logger.DebugLog(dependency.ToString(), $"End. {dependency.QuantityMode} {dependency.QuantityMultiplier}", nameof(TrySynchronizeState));
        }

        /// <summary>
        /// Dispatches a performed parent request to the matching handler, running it through the
        /// dependency synchronizer's InvokeSynchronously. Place, modify and cancel require a
        /// TradingOperationResult; with any other result they fall through to the default case and
        /// throw, which ProcessPerformedRequest logs.
        /// </summary>
        private void HandleRequest(
            LocalCopyTradingDependency dependency,
            RequestParameters parameters,
            object result,
            double originalOrderPrice)
        {
            var synchronizer = GetSynchronizer(dependency, nameof(HandleRequest));

            synchronizer.InvokeSynchronously(() =>
            {
                switch (parameters)
                {
                    // omitQuantityCalculation is false here, so the mirrored quantity is always
                    // recomputed by the synchronizer for copied requests.
                    case PlaceOrderRequestParameters placeParameters when result is TradingOperationResult operationResult:
                    {
                        HandlePlaceOrderRequest(dependency, placeParameters, operationResult, false, out _);
                        break;
                    }
                    case ModifyOrderRequestParameters modifyParameters when result is TradingOperationResult operationResult:
                    {
                        HandleModifyOrderRequest(dependency, modifyParameters, operationResult, originalOrderPrice);

                        break;
                    }
                    case CancelOrderRequestParameters cancelParameters when result is TradingOperationResult operationResult:
                    {
                        HandleCancelOrderRequest(dependency, cancelParameters, operationResult);
                        break;
                    }
                    case CancelAllOpenOrdersRequests.CancelAllOpenOrdersOnSymbolRequest cancelAllOrdersRequest:
                    {
                        HandleCancelAllOpenOrdersOnSymbolRequest(dependency, cancelAllOrdersRequest);
                        break;
                    }
                    case CancelAllOpenOrdersRequests.CancelAllOpenOrdersOnAccountRequest cancelAllOpenOrdersOnAccountRequest:
                    {
                        HandleCancelAllOpenOrdersOnAccountRequest(dependency, cancelAllOpenOrdersOnAccountRequest);
                        break;
                    }
                    case CancelAllOpenOrdersRequests.CancelAllOpenOrdersOnSymbolAndAccountRequest cancelOrdersOnSymbolAndAccountRequest:
                    {
                        HandleCancelAllOpenOrdersOnSymbolAndAccountRequest(dependency, cancelOrdersOnSymbolAndAccountRequest);
                        break;
                    }
                    case ClosePositionRequestParameters closePositionParameters:
                    {
                        HandleClosePositionRequest(dependency, closePositionParameters);
                        break;
                    }
                    case LinkOCORequestParameters linkOcoOrdersParameters:
                    {
                        HandleLinkOcoRequest(dependency, linkOcoOrdersParameters);
                        break;
                    }
                    default:
                    {
                        // Unknown request types reach this throw; the exception is caught and
                        // logged per dependency in ProcessPerformedRequest.
                        throw new ArgumentOutOfRangeException("Unsupported request type or invalid result", innerException: null);
                    }
                }
            });
        }

        /// <summary>
        /// Places a mirrored copy of a parent order on the dependency's account, then links the
        /// parent order id to the new order id. On success orderId holds the new id, or the
        /// existing id when the order was already copied.
        /// </summary>
        private void HandlePlaceOrderRequest(
            LocalCopyTradingDependency dependency,
            PlaceOrderRequestParameters parameters,
            TradingOperationResult result,
            bool omitQuantityCalculation,
            out string orderId)
        {
            Logger.DebugLog(dependency.ToString(), $"Begin. Parameters = {parameters}, Result = {result}, {omitQuantityCalculation}", nameof(HandlePlaceOrderRequest));

            // Stays null if the method throws before any id is assigned.
            orderId = null;

            if (dependency.Account == null)
                throw new ArgumentNullException(nameof(dependency.Account));

            var synchronizer = GetSynchronizer(dependency, nameof(HandlePlaceOrderRequest));

            // Prevents duplicates: a parent order already linked to a mirrored order that is still
            // open is left alone, and orderId keeps that linked id. A link whose mirrored order is
            // closed or unknown does not stop a new placement.
            if (synchronizer.TryGetLinkedOrderId(result.OrderId, out orderId) && dependency.OrderStates.TryGetValue(orderId, out var orderState) && orderState.IsOpened)
            {
                Logger.DebugLog(dependency.ToString(), $"Already synchronized. Stopped", nameof(HandlePlaceOrderRequest));
                return;
            }

            // The parent symbol belongs to another connection or account, so an equivalent symbol
            // must be found for the dependency; without one nothing can be placed.
            if (!dependency.TryFindSimilarSymbol(parameters.Symbol, out var symbol, nameof(HandlePlaceOrderRequest)))
                throw new Exception($"Can't find symbol {parameters.Symbol.Name}");

            // A clone keeps the parent's own request untouched while symbol, account, order type
            // and sending source are replaced for the copy.
            var newParameters = (PlaceOrderRequestParameters)parameters.Clone();

            newParameters.Symbol = symbol;
            newParameters.Account = dependency.Account;
            // The parent's order type id is tried first; when it does not resolve on the mirrored
            // symbol, OrderType is null and the first allowed type with the same usage and
            // behavior is used instead.
            newParameters.OrderTypeId = parameters.OrderTypeId;

            newParameters.SendingSource = GetSendingSource();

            if (newParameters.OrderType == null)
            {
                var orderType = symbol
                    .GetAlowedOrderTypes(parameters.OrderType.Usage)
                    .FirstOrDefault(ot => ot.Behavior == parameters.OrderType.Behavior);

                if (orderType == null)
                    throw new Exception($"Can't find order type {parameters.OrderType.Id}");

                newParameters.OrderTypeId = orderType.Id;
            }

            UpdateAdditionalParameters(parameters, newParameters);

            // Callers that supply an exact quantity skip the synchronizer's scaling, which is how
            // SynchronizeOrder enforces its quantity.
            if (!omitQuantityCalculation)
                newParameters.Quantity = synchronizer.CalculateQuantity(parameters, symbol, dependency.Account);

            // Bracket quantities are rescaled only when every item has a numeric quantity; an
            // empty list also passes, with no items to change.
            if (parameters.StopLossItems.All(i => !double.IsNaN(i.Quantity)))
                CalculateBracketsQuantity(parameters.StopLossItems, parameters.Quantity, newParameters.StopLossItems, newParameters.Quantity, parameters.Symbol);

            if (parameters.TakeProfitItems.All(i => !double.IsNaN(i.Quantity)))
                CalculateBracketsQuantity(parameters.TakeProfitItems, parameters.Quantity, newParameters.TakeProfitItems, newParameters.Quantity, parameters.Symbol);

            // Converts bracket values to the price measurement the mirrored order type expects.
            CheckBracketsValue(dependency, parameters, newParameters);

            // Find position id for bracket request
            if (!string.IsNullOrEmpty(parameters.PositionId))
            {
                // A bracket request with a PositionId is attached to the dependency's position on
                // the same symbol and account with the opposite side; for example, a sell
                // stop-loss attaches to a mirrored long position.
                var position = dependency.Connection.BusinessObjects.Positions
                    .FirstOrDefault(p => p.Symbol.IsSameAs(symbol) && p.Account.Equals(dependency.Account) &&
                                         p.Side != parameters.Side);

                if (position == null)
                    throw new Exception($"Can't find position for bracket request {parameters}");

                newParameters.PositionId = position.Id;
            }

            // Rounding comes after every price on newParameters has been set, including the
            // converted brackets.
            RoundPricesToTickSize(newParameters);


            Logger.DebugLog(dependency.ToString(), $"Place order ({newParameters})", nameof(HandlePlaceOrderRequest));

            // Waits on the dependency connection's rate limiter, when it has one, before sending.
            dependency.Connection.Limitation?.Wait(newParameters.Type, newParameters.CancellationToken);

            var placeOrderResult = Core.Instance.PlaceOrder(newParameters);

            // The custom exception carries newParameters, so ProcessPerformedRequest can log the
            // exact request that failed.
            if (placeOrderResult.Status != TradingOperationResultStatus.Success)
                throw new LocalCopyTradingException(placeOrderResult.Message, newParameters);

            Logger.DebugLog(dependency.ToString(), $"Link orders: {result.OrderId} and {placeOrderResult.OrderId}", nameof(HandlePlaceOrderRequest));
            // This link is what later modify, cancel and OCO requests use to find the mirrored
            // order.
            synchronizer.LinkOrders(result.OrderId, placeOrderResult.OrderId, nameof(HandlePlaceOrderRequest));
            orderId = placeOrderResult.OrderId;

            Logger.LogTrading(
                dependency.Connection?.Name,
                $"{LocalCopyTradingDependency.FormatRequest(parameters)} from {parameters.Symbol.Connection.Name} ({newParameters.Format()})",
                nameof(HandlePlaceOrderRequest));
        }

        private void HandleModifyOrderRequest(
            LocalCopyTradingDependency dependency,
            ModifyOrderRequestParameters parameters,
            TradingOperationResult result,
            double originOrderPrice)
        {
            var synchronizer = GetSynchronizer(dependency, nameof(HandleModifyOrderRequest));

            IOrder order;

            // Uses the stored link when there is one. Without a link, post-synchronization treats
            // the request as an error, while otherwise the order is matched by side, behavior and
            // pre-modification price, then linked for later requests.
            if (synchronizer.TryGetLinkedOrderId(parameters.OrderId, out var orderId))
            {
                // Can be null when the linked order is no longer among the connection's orders;
                // the check below then throws.
                order = dependency.Connection?.BusinessObjects?.Orders?.FirstOrDefault(o => o.Id == orderId);
            }
            else
            {
                if (Context.Settings.PostSynchronizationEnabled)
                    throw new InvalidOperationException($"Can't find order id for {dependency.Account}. Parent order id = {parameters.OrderId}");

                order = FindSimilarOrder(dependency, parameters.Side, parameters.OrderType.Behavior, originOrderPrice);

                if (order != null)
                    synchronizer.LinkOrders(parameters.OrderId, order.Id, nameof(HandleModifyOrderRequest));
            }

            if (order == null)
                throw new ArgumentNullException(nameof(order));

            if (dependency.Account == null)
                throw new ArgumentNullException(nameof(dependency.Account));

            var newParameters = (ModifyOrderRequestParameters)parameters.Clone();

            newParameters.OrderId = order.Id;
            newParameters.Symbol = order.Symbol;
            newParameters.Account = dependency.Account;
            newParameters.PositionId = order.PositionId;
            newParameters.GroupId = order.GroupId;
            // Starts from the mirrored order's remaining quantity; this is kept only when a
            // bracket's proportional quantity cannot be calculated.
            newParameters.Quantity = order.RemainingQuantity;

            newParameters.SendingSource = GetSendingSource();

            if (newParameters.OrderType == null)
            {
                var orderType = order.Symbol
                    .GetAlowedOrderTypes(parameters.OrderType.Usage)
                    .FirstOrDefault(ot => ot.Behavior == parameters.OrderType.Behavior);

                if (orderType == null)
                    throw new Exception($"Can't find order type {parameters.OrderType.Id}");

                newParameters.OrderTypeId = orderType.Id;
            }

            UpdateAdditionalParameters(parameters, newParameters);

            // A regular order is rescaled from the parent request by the synchronizer. A bracket
            // order is sized against its position through TryCalculateQuantityForOco, using the
            // parent order looked up on the parent's connection.
            if (!order.IsBracket())
            {
                newParameters.Quantity = synchronizer.CalculateQuantity(parameters, order.Symbol, order.Account);
            }
            else if (Core.Instance.GetOrderById(parameters.OrderId, parameters.ConnectionId) is { } parentOrder &&
                     TryCalculateQuantityForOco(dependency, parentOrder, parameters.Quantity, order, out var quantity))
            {
                newParameters.Quantity = quantity;
            }
            
            // Same bracket handling as for placement: quantities are rescaled only when all are
            // numeric, then the price measurement is converted.
            if (parameters.StopLossItems.All(i => !double.IsNaN(i.Quantity)))
                CalculateBracketsQuantity(parameters.StopLossItems, parameters.Quantity, newParameters.StopLossItems, newParameters.Quantity, parameters.Symbol);

            if (parameters.TakeProfitItems.All(i => !double.IsNaN(i.Quantity)))
                CalculateBracketsQuantity(parameters.TakeProfitItems, parameters.Quantity, newParameters.TakeProfitItems, newParameters.Quantity, parameters.Symbol);

            CheckBracketsValue(dependency, parameters, newParameters);
            RoundPricesToTickSize(newParameters);

            Logger.DebugLog(dependency.ToString(), $"Modify order ({newParameters})", nameof(HandleModifyOrderRequest));

            dependency.Connection.Limitation?.Wait(newParameters.Type, newParameters.CancellationToken);

            var modifyOrderResult = Core.Instance.ModifyOrder(newParameters);

            if (modifyOrderResult.Status != TradingOperationResultStatus.Success)
                throw new InvalidOperationException(modifyOrderResult.Message);

            // When both the parent result and the mirrored result carry order ids, the old pair is
            // replaced by a link between those result ids, so a modification that yields a new
            // order id still maps correctly.
            if (result.OrderId != null && modifyOrderResult.OrderId != null)
            {
                Logger.DebugLog(dependency.ToString(), $"Unlink orders: {parameters.OrderId} and {orderId}", nameof(HandleModifyOrderRequest));
                synchronizer.UnlinkOrders(parameters.OrderId, orderId);
                Logger.DebugLog(dependency.ToString(), $"Link orders: {result.OrderId} and {modifyOrderResult.OrderId}", nameof(HandleModifyOrderRequest));
                synchronizer.LinkOrders(result.OrderId, modifyOrderResult.OrderId, nameof(HandleModifyOrderRequest));
            }

            Logger.LogTrading(
                dependency.Connection?.Name,
                $"{LocalCopyTradingDependency.FormatRequest(parameters)} according to {parameters.Symbol.Connection.Name} ({newParameters.Format()})",
                nameof(HandleModifyOrderRequest));
        }

        private void HandleCancelOrderRequest(
            LocalCopyTradingDependency dependency,
            CancelOrderRequestParameters parameters,
            TradingOperationResult result)
        {
            var synchronizer = GetSynchronizer(dependency, nameof(HandleCancelOrderRequest));
            
            IOrder order;
            
            // A linked order must still exist on the dependency connection, otherwise this throws.
            // An unlinked order is matched by the parent order's side, behavior and execution
            // price, and is not linked afterwards.
            if (synchronizer.TryGetLinkedOrderId(parameters.OrderId, out var orderId))
            {
                order = Core.Instance.GetOrderById(orderId, dependency.ConnectionId) ?? throw new InvalidOperationException($"Can't find order with id = {orderId}");
            }
            else
            {
                if (Context.Settings.PostSynchronizationEnabled)
                    throw new InvalidOperationException($"Can't find order id for {dependency.Account}. Parent order id = {parameters.OrderId}");
                
                order = FindSimilarOrder(dependency, parameters.Order.Side, parameters.Order.OrderType.Behavior, parameters.Order.GetExecutionPrice());
            }

            if (order == null)
                throw new ArgumentNullException(nameof(order));

            Logger.DebugLog(dependency.ToString(), $"Unlink orders: {parameters.OrderId} and {order.Id}", nameof(HandleCancelOrderRequest));
            // The link is removed before the cancel is sent, so it is gone even if the cancel
            // fails.
            synchronizer.UnlinkOrders(parameters.OrderId, order.Id);

            var cancelOrderParameters = new CancelOrderRequestParameters
            {
                Order = order as Order,
                SendingSource = GetSendingSource()
            };

            Logger.DebugLog(dependency.ToString(), $"Cancel order ({cancelOrderParameters})", nameof(HandleCancelOrderRequest));

            dependency.Connection.Limitation?.Wait(cancelOrderParameters.Type, cancelOrderParameters.CancellationToken);

            var cancelOrderResult = Core.Instance.CancelOrder(cancelOrderParameters);

            if (cancelOrderResult.Status != TradingOperationResultStatus.Success)
                throw new InvalidOperationException(cancelOrderResult.Message);

            Logger.LogTrading(
                dependency.Connection?.Name,
                $"{LocalCopyTradingDependency.FormatRequest(parameters)} according to {parameters.Order.Symbol.Connection.Name} ({order.Format()})",
                nameof(HandleCancelOrderRequest));
        }

        private void HandleClosePositionRequest(
            LocalCopyTradingDependency dependency,
            ClosePositionRequestParameters parameters)
        {
            // Maps the parent position's symbol; a missing symbol throws, but a missing mirrored
            // position returns quietly below.
            if (!dependency.TryFindSimilarSymbol(parameters.Position.Symbol, out var symbol, nameof(HandleClosePositionRequest)))
                throw new Exception($"Can't find symbol {parameters.Position.Symbol.Name}");

            // Find mirrored position
            if (!TryFindPosition(dependency, symbol, parameters.Position.Side, out var position))
                return;
            
            // The mirrored position is recorded before the close request is sent.
            CacheClosedPosition(dependency, position);
            
            // Closes the same fraction of the mirrored position as of the parent position. For
            // example, closing 4 of a parent position of 10 gives 0.4, so a mirrored position of 5
            // closes 2; the result is not rounded here.
            var closeQuantity = parameters.CloseQuantity / parameters.Position.Quantity;

            var newParameters = new ClosePositionRequestParameters
            {
                Position = position,
                CloseQuantity = closeQuantity * position.Quantity,
                SendingSource = GetSendingSource()
            };

            position.Symbol.Connection.Limitation?.Wait(newParameters.Type, newParameters.CancellationToken);

            var closePositionResult = Core.Instance.ClosePosition(newParameters);

            if (closePositionResult.Status != TradingOperationResultStatus.Success)
                throw new InvalidOperationException(closePositionResult.Message);

            Logger.LogTrading(
                dependency.Connection?.Name,
                LocalCopyTradingDependency.FormatRequest(parameters),
                nameof(HandleClosePositionRequest));
        }
        
        private void HandleLinkOcoRequest(
            LocalCopyTradingDependency dependency,
            LinkOCORequestParameters parameters)
        {
            // Collects the mirrored counterparts of the parent OCO group, ignoring orders that
            // have no link or whose mirrored order can no longer be found.
            var linkedOrders = new List<IOrder>();
            var synchronizer = GetSynchronizer(dependency, nameof(HandleLinkOcoRequest));
            
            foreach (var order in parameters.OrdersToLink)
            {
                if (synchronizer.TryGetLinkedOrderId(order.Id, out var linkedOrderId) && 
                    Core.Instance.GetOrderById(linkedOrderId, dependency.ConnectionId) is {} linkedOrder)
                {
                    linkedOrders.Add(linkedOrder);
                }
            }

            // An OCO group needs at least two orders; for example, if only one of three parent
            // orders was copied, nothing is sent.
            if (linkedOrders.Count < 2)
            {
                Logger.LogTrading(dependency.Connection?.Name, $"Can't link orders: orders count less than 2", nameof(HandleLinkOcoRequest));
                return;
            }

            Core.Instance.SendCustomRequest(dependency.ConnectionId, new LinkOCORequestParameters
            {
                CancellationToken = parameters.CancellationToken,
                SendingSource = GetSendingSource(),
                OrdersToLink = linkedOrders
            });
            
            Logger.LogTrading(dependency.Connection?.Name, LocalCopyTradingDependency.FormatRequest(parameters), nameof(HandleLinkOcoRequest));
        }

        /// <summary>
        /// Raised before a parent request is performed, so this is the only point at which a
        /// modified order's old price can still be read.
        /// </summary>
        private void ConnectionOnNewRequest(object sender, RequestEventArgs e)
        {
            if (!IsRequestShouldBeHandled(e.RequestParameters))
                return;

            if (e.RequestParameters is ModifyOrderRequestParameters modifyParameters)
            {
                // The price is stored under the request id and read back in
                // ProcessPerformedRequest to locate the unlinked mirrored order by its previous
                // price.
                var parentUpdatedOrder = Core.Instance.GetOrderById(modifyParameters.OrderId, ParentConnection?.Id);

                // In fact it's better to use "opened price" instead of the current origin market price.
                if (parentUpdatedOrder != null)
                    originalOrderPriceCache[e.RequestParameters.RequestId] = parentUpdatedOrder.GetExecutionPrice();
            }

            // Marks the request as begun; EndRequest is called after the performed request has
            // been processed.
            threadsSynchronizer.BeginRequest(e.RequestParameters);
        }

        /// <summary>
        /// Processing is queued on RequestProcessor instead of running on the event thread.
        /// </summary>
        private void ConnectionOnNewPerformedRequest(object sender, PerformedRequestEventArgs e)
        {
            if (!IsRequestShouldBeHandled(e.RequestParameters))
                return;

            RequestProcessor.Push(() =>
            {
                try
                {
                    ProcessPerformedRequest(e.RequestParameters, e.RequestResult);
                }
                finally
                {
                    // In a finally block so every begun request is ended, even when processing
                    // throws.
                    threadsSynchronizer.EndRequest(e.RequestParameters);
                }
            });
        }

        private void ProcessPerformedRequest(RequestParameters parameters, object result)
        {
            // Failed parent requests are not copied, with one exception: a failed cancel of a
            // parent order whose recorded state is known and no longer open is still mirrored, so
            // the copy is cancelled too. A cancel of an order with no recorded state is dropped.
            if (result is TradingOperationResult { Status: not TradingOperationResultStatus.Success } operationResult &&
                (parameters is not CancelOrderRequestParameters cancelOrderRequest || !Context.OrderStates.TryGetValue(cancelOrderRequest.OrderId, out var orderState) || orderState.IsOpened))
            {
                Logger.LogError(ParentConnection?.Name, operationResult.Message, callerName: nameof(ProcessPerformedRequest));
                return;
            }

            // Skip existing order request.
            if (parameters is ModifyOrderRequestParameters modifyOrderRequestParameters && Context.ExistingOrdersCache.Contains(modifyOrderRequestParameters.OrderId) ||
                parameters is CancelOrderRequestParameters cancelOrderParameters && Context.ExistingOrdersCache.Contains(cancelOrderParameters.OrderId))
            {
                // Modify and cancel requests for orders in ExistingOrdersCache are ignored;
                // SynchronizeOrder takes an order out of this cache to make it copyable.
                Logger.DebugLog(ToString(), $"Existing order detected, skip it ({parameters})", nameof(ProcessPerformedRequest));
                return;
            }

            // Builds the list of receiving dependencies; for a sub-operation of a group operation,
            // each dependency can opt out through IsSkipGroupOperationRequired.
            var dependencies = new List<LocalCopyTradingDependency>();
            
            var parentOperation = (parameters as ISubTradingOperation)?.ParentOperation;

            Logger.DebugLog(ToString(), $"{parameters}", nameof(ProcessPerformedRequest));
            
            foreach (var dependency in Context.ActiveDependencies)
            {
                if (parentOperation != null && dependency.IsSkipGroupOperationRequired(parentOperation))
                {
                    continue;
                }

                dependencies.Add(dependency);
            }

            // With no receiver, even the original request is not logged.
            if (!dependencies.Any())
            {
                return;
            }

            // Log original request
            Logger.LogTrading(ParentConnection?.Name, CopyTradingAlgorithm.FormatRequest(parameters), nameof(ProcessPerformedRequest));

            // Stays NaN for requests other than modify. For a modify, the price cached when the
            // request was raised is preferred, and the request's own execution price (the new
            // price) is the fallback.
            var originalOrderPrice = double.NaN;
            
            if (parameters is ModifyOrderRequestParameters originModifyOrderParameters && !originalOrderPriceCache.TryGetValue(parameters.RequestId, out originalOrderPrice))
                originalOrderPrice = originModifyOrderParameters.GetExecutionPrice();

            // Handle request for every dependency (parallel)
            Parallel.ForEachAsync(dependencies, ParallelOptions, (dependency, _) =>
            {
                // Every dependency is handled in parallel and the call blocks until all have
                // finished; failures are caught per dependency, so one failing account does not
                // stop the others.
                try
                {
                    HandleRequest(dependency, parameters, result, originalOrderPrice);
                }
                catch (LocalCopyTradingException e)
                {
                    Logger.LogError(dependency.Connection?.Name, e.GetMessageRecursive(), e.OrderRequestParameters,
                        nameof(ProcessPerformedRequest));
                }
                catch (Exception e)
                {
                    Logger.LogError(dependency.Connection?.Name, e.GetMessageRecursive(),
                        callerName: nameof(ProcessPerformedRequest));
                }

                return ValueTask.CompletedTask;
            }).GetResultWithoutContextCapturing();
        }

        private void CoreOnOrderAdded(Order order)
        {
            // Order events are ignored while the bot is inactive, so synchronizers miss changes
            // that happen during that time.
            if (!Context.IsActive)
                return;

            // Update parent cache (for parent orders only).
            if (Context.IsRelatedTradingObject(order))
            {
                // Parent account orders are passed to every synchronizer that exists; dependencies
                // whose synchronizer has not been created yet do not receive them.
                lock (synchronizerCacheLocker)
                {
                    foreach (var (key, value) in synchronizerCache)
                    {
                        value.OnParentOrderAdded(order);
                    }
                }
            }

            // Cache all "non-existing" orders.
            foreach (var dependency in Context.ActiveDependencies)
            {
                // An order belonging to a dependency goes to that dependency's synchronizer, which
                // is created if it does not exist yet.
                if (dependency.IsActive && dependency.IsRelatedTradingObject(order))
                {
                    GetSynchronizer(dependency, nameof(CoreOnOrderAdded)).OnCurrentOrderAdded(order);
                }
            }
        }

        private void CoreOnOrderRemoved(Order order)
        {
            if (!Context.IsActive)
                return;
            
            // Parent orders leave ExistingOrdersCache when removed, so a reused id is not skipped
            // later.
            var isParentRelated = Context.IsRelatedTradingObject(order);
            
            if (isParentRelated)
                Context.ExistingOrdersCache.Remove(order.Id);
            
            foreach (var dependency in Context.ActiveDependencies)
            {
                // Every active dependency is notified about a removed parent order, but only the
                // owning dependency is notified about its own order; isParentRelated tells the
                // synchronizer which case it is.
                if (!dependency.IsActive || !isParentRelated && !dependency.IsRelatedTradingObject(order))
                    continue;

                GetSynchronizer(dependency, nameof(CoreOnOrderRemoved)).OnOrderRemoved(order, isParentRelated);
            }
        }

        /// <summary>
        /// Records order status changes and, for parent orders under post-synchronization,
        /// schedules a delayed full synchronization.
        /// </summary>
        private void CoreOnOrdersHistoryAdded(OrderHistory orderHistory)
        {
            if (!Context.IsActive)
                return;
            
            if (Context.IsRelatedTradingObject(orderHistory))
            {
                // Update parent order status.
                Context.UpdateOrderState(orderHistory.Id, orderHistory.Status);

                // Without post-synchronization, only the parent order state is updated.
                if (!Context.Settings.PostSynchronizationEnabled)
                    return;
                
                // A price-triggered parent order that every active dependency has already linked
                // needs no resynchronization; with no active dependencies, All is true and this
                // also returns.
                if (orderHistory.OrderType?.Behavior == OrderTypeBehavior.TriggerByPrice &&
                    Context.ActiveDependencies.All(d => d.IsOrderLinked(orderHistory.Id)))
                {
                    // Un-trigger price orders aren't posted by the PostSynchronize. 
                    return;
                }
                
                // Schedule "synchronization", because CoreOnOrdersHistoryAdded event is called before
                // CoreOnOrderRemoved event.
                lock (synchronizationLocker)
                {
                    // Debounce: each history event cancels the pending delay and starts a new one,
                    // so a burst of events yields one synchronization. For example, three events
                    // 100 ms apart with a 500 ms delay give one run about 500 ms after the third
                    // event.
                    synchronizationDelayTokenSource?.Cancel();
                    synchronizationDelayTokenSource = new CancellationTokenSource();
                    
                    var token = synchronizationDelayTokenSource.Token;
                    
                    // Any exception while scheduling is swallowed, so the Core event handler never
                    // throws.
                    try
                    {
                        Task.Delay(Context.Settings.PostSynchronizationDelayMs, token)
                            .ContinueWith(_ =>
                            {
                                // Checked again because cancellation can arrive after the delay
                                // has completed but before the continuation body runs.
                                if (token.IsCancellationRequested)
                                    return;
                                
                                // Do not reset schedule for synchronization on failed attempt to avoid infinite synchronizations.
                                if (TrySynchronizeState())
                                    return;
                                
                                // Reached only when another synchronization was running;
                                // re-entering the handler schedules a fresh delay, so this change
                                // is still synchronized afterwards.
                                CoreOnOrdersHistoryAdded(orderHistory);
                            }, token);
                    }
                    catch
                    {
                        // suppress
                    }
                }
            }
            else
            {
                // Update "current" order statuses for active dependencies.
                foreach (var dependency in Context.ActiveDependencies)
                {
                    // For each active dependency that owns the order, the status is written to
                    // Context's order states.
                    if (!dependency.IsRelatedTradingObject(orderHistory))
                        continue;
                                
                    Context.UpdateOrderState(orderHistory.Id, orderHistory.Status);
                }
            }
        }

        /// <summary>
        /// Timer callback from the base class; clears each synchronizer's realtime sync map cache
        /// under the cache lock.
        /// </summary>
        protected override void OnTimerCallback(object state)
        {
            lock (synchronizerCacheLocker)
            {
                foreach (var (key, value) in synchronizerCache)
                {
                    value.ClearRealtimeSyncMapCache();
                }
            }
        }
        
        /// <summary>
        /// Decides whether a parent connection request should be copied; both request events use
        /// this filter.
        /// </summary>
        private bool IsRequestShouldBeHandled(RequestParameters requestParameters)
        {
            if (!Context.IsActive)
                return false;

            // Requests sent by this algorithm carry its own sending source and are skipped, so
            // mirrored orders sent over the same connection are not copied again.
            if (requestParameters.SendingSource == GetSendingSource())
                return false;

            // Other accounts on the same connection are ignored; requests that do not implement
            // ICurrentAccount pass this check.
            if (requestParameters is ICurrentAccount currentAccount &&
                !currentAccount.CurrentAccount.Equals(Context.Account))
            {
                Logger.DebugLog(Context.ToString(), $"Account doesn't match: {currentAccount.CurrentAccount} and {Context.Account}", nameof(IsRequestShouldBeHandled));
                return false;
            }
            
            return true;
        }

        /// <summary>
        /// Sizes a mirrored bracket order by the share of its position that the parent order
        /// covers.
        /// </summary>
        private bool TryCalculateQuantityForOco(
            LocalCopyTradingDependency dependency, 
            IOrder parentOrder, 
            double parentNewQuantity, 
            IOrder currentOrder, 
            out double quantity)
        {
            quantity = double.NaN;
            
            if (!parentOrder.TryGetRelatedPosition(out var parentPosition) || 
                !currentOrder.TryGetRelatedPosition(out var currentPosition))
            {
                Logger.DebugLog(dependency.ToString(), $"Can't find related positions. Parent order: {parentOrder}. Current order: {currentOrder}", nameof(TryCalculateQuantityForOco));
                return false;
            }

            // The ratio is the parent's new quantity over the parent position, capped at 1, and it
            // is applied to the mirrored position and rounded to the lot step. For example, a
            // parent quantity of 5 on a position of 10 gives 0.5, so a mirrored position of 4 with
            // lot step 1 gets 2; a parent quantity of 12 is capped at ratio 1, giving 4.
            var parentQuantityRatio = Math.Min(1, parentNewQuantity / parentPosition.Quantity);
            
            // Note: minimal order size is verified by the "Core" instance when sending requests - so don't ignore possible exceptions
            quantity = Math.Min(currentPosition.Quantity, currentPosition.Quantity * parentQuantityRatio).RoundToIncrement(currentOrder.Symbol.LotStep);
            
            Logger.DebugLog(dependency.ToString(), $"Result = {quantity}", nameof(TryCalculateQuantityForOco));
            
            return true;
        }

        /// <summary>
        /// Maps parent bracket quantities onto the mirrored order's quantity through
        /// CopyTradingSynchronizer.CalculateQuantities and writes them back by index;
        /// currentBrackets is a clone of parentBrackets, so both lists have the same length.
        /// </summary>
        private void CalculateBracketsQuantity(
            List<SlTpHolder> parentBrackets,
            double parentQuantity,
            List<SlTpHolder> currentBrackets,
            double currentQuantity,
            Symbol symbol)
        {
            var newBracketsQuantities = CopyTradingSynchronizer.CalculateQuantities(
                parentBrackets.Select(i => i.Quantity).ToArray(),
                parentQuantity, currentQuantity, symbol);

            for (var i = 0; i < currentBrackets.Count; i++)
            {
                currentBrackets[i].Quantity = newBracketsQuantities[i];
            }
        }

        /// <summary>
        /// Rewrites bracket items whose price measurement differs from the mirrored order type's
        /// SL/TP measurement, switching between absolute prices and tick offsets around a reference
        /// order price.
        /// </summary>
        private void CheckBracketsValue(
            LocalCopyTradingDependency dependency, 
            OrderRequestParameters parentRequest,
            OrderRequestParameters currentRequest,
            [CallerMemberName] string callerName = null)
        {
            if (currentRequest.OrderType == null)
            {
                Logger.DebugLog(dependency.ToString(), $"Current order type is null ({currentRequest})", callerName);
                return;
            }

            // With no parent symbol or no last price, nothing is converted.
            if (parentRequest.Symbol == null || double.IsNaN(parentRequest.Symbol.Last))
            {
                Logger.DebugLog(dependency.ToString(), $"Can't determine current price ({parentRequest})", callerName);
                return;
            }

            // The reference price is the request's execution price, then the mirrored symbol's
            // last price, then the parent symbol's last price.
            var orderPrice = currentRequest.GetExecutionPrice();
            if (double.IsNaN(orderPrice)) orderPrice = currentRequest.Symbol.Last;
            if (double.IsNaN(orderPrice)) orderPrice = parentRequest.Symbol.Last;
            if (double.IsNaN(orderPrice))
            {
                Logger.DebugLog(dependency.ToString(), $"Can't determine order price ({parentRequest})", callerName);
                return;
            }

            void UpdateBracketsPrices(
                IList<SlTpHolder> items,
                int factor,
                Func<double, SlTpHolder, SlTpHolder> createNewItemFunc)
            {
                if (items == null)
                    return;

                for (var index = 0; index < items.Count; index++)
                {
                    var item = items[index];

                    // Trailing items and items already in the target measurement are left
                    // unchanged.
                    if (item.IsTrailing || item.PriceMeasurement == currentRequest.OrderType.SLTPPriceMeasurement)
                        continue;

                    if (currentRequest.OrderType.SLTPPriceMeasurement == PriceMeasurement.Absolute)
                    {
                        // Treats the item as an offset and moves it away from the order price by
                        // factor. For example, a buy order at 100 with a stop-loss of 10 ticks
                        // becomes CalculatePrice(100, -10), 10 ticks below; tick arithmetic uses
                        // the parent symbol.
                        var newPrice = parentRequest.Symbol.CalculatePrice(orderPrice, factor * item.Price);

                        Logger.DebugLog(dependency.ToString(), $"New price for {item} = {newPrice}",
                            nameof(CheckBracketsValue));

                        items[index] = createNewItemFunc(newPrice, item);
                    }
                    else
                    {
                        // Treats the item as an absolute price and stores its distance in ticks.
                        // For example, an order at 100 with a stop at 98 and a tick size of 0.5
                        // becomes an offset of 4 ticks.
                        var newOffset = Math.Abs(parentRequest.Symbol.CalculateTicks(orderPrice, item.Price));

                        Logger.DebugLog(dependency.ToString(), $"New offset for {item} = {newOffset}",
                            nameof(CheckBracketsValue));

                        items[index] = createNewItemFunc(newOffset, item);
                    }
                }
            }

            // The factor puts a buy order's stop-loss below the price and a sell order's above it,
            // with the opposite for take-profit. The replacement items keep the quantity and
            // quantity percentage, and stop-losses are rebuilt as non-trailing.
            UpdateBracketsPrices(currentRequest.StopLossItems, currentRequest.Side == Side.Buy ? -1 : 1,
                (p, h) => SlTpHolder.CreateSL(p, currentRequest.OrderType.SLTPPriceMeasurement, false, h.Quantity,
                    h.QuantityPercentage));
            UpdateBracketsPrices(currentRequest.TakeProfitItems, currentRequest.Side == Side.Sell ? -1 : 1,
                (p, h) => SlTpHolder.CreateTP(p, currentRequest.OrderType.SLTPPriceMeasurement, h.Quantity,
                    h.QuantityPercentage));
        }

        /// <summary>
        /// Fallback match for a mirrored order that has no link. Candidates must not be in the
        /// dependency's ExistingOrdersCache and must share the side and behavior; each gets its
        /// percentage deviation from price, orders with equal deviation collapse to the first one,
        /// and the closest within 0.05% wins.
        /// </summary>
        private IOrder FindSimilarOrder(LocalCopyTradingDependency dependency, Side side, OrderTypeBehavior behavior, double price)
        {
            var deltaByOrderId = dependency.Connection.BusinessObjects.Orders
                .Where(o => !dependency.ExistingOrdersCache.Contains(o.Id) && o.Side == side && o.OrderType.Behavior == behavior)
                .GroupBy(o => Math.Abs(o.GetExecutionPrice() / price - 1) * 100)
                .ToDictionary(
                    g => g.Key,
                    g => g.First());

            if (!deltaByOrderId.Any())
                return null;

            // For example, with price 100, an order at 100.03 (0.03%) is accepted and one at 99.9
            // (0.1%) is not; a NaN price makes every deviation NaN, so nothing passes and null is
            // returned.
            var possibleDeltas = deltaByOrderId.Keys.Where(d => d <= 0.05d).ToList();

            if (!possibleDeltas.Any())
                return null;

            var minDelta = possibleDeltas.Min();

            return deltaByOrderId[minDelta];
        }

        /// <summary>
        /// Returns the dependency's synchronizer, creating and caching it under the lock on first
        /// use, so concurrent callers share one instance per dependency key.
        /// </summary>
        private CopyTradingSynchronizer GetSynchronizer(LocalCopyTradingDependency dependency, [CallerMemberName] string callerName = null)
        {
            CopyTradingSynchronizer synchronizer;
            
            lock (synchronizerCacheLocker)
            {
                if (!synchronizerCache.TryGetValue(dependency, out synchronizer))
                {
                    synchronizerCache.Add(dependency, synchronizer = new CopyTradingSynchronizer(Context, dependency, this));
                }
            }
            
            if (synchronizer == null)
                Logger.DebugLog(dependency.ToString(), "Can't find synchronizer", callerName);

            return synchronizer;
        }
    }
}
