/*
 * Keeps the protective orders of one symbol and account position merged into a single stop and a
 * single take, and links the pair as OCO when the account rules allow it. Core position and order
 * events and connection request events update shared state: the current position, the bracket
 * quantity still awaited, the current stop and take ids, and the reversal flags. That state
 * decides when CheckIfAdjustingRequired starts AdjustSlTp on a background task, and taskLocker
 * allows only one run at a time. Initialize must run before any event arrives because every
 * handler reads the symbol, account and id sets it fills; Dispose detaches the same handlers. A
 * market order against the position that is larger than the position is treated as a reversal, and
 * the existing brackets are then placed again, mirrored around the new open price.
 */
using AdvancedBracketsPlacingStrategy.Abstractions;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Modules;
using TradingPlatform.BusinessLayer.Utils;

namespace AdvancedBracketsPlacingStrategy.Workers
{
    internal class AdjustBracketsWorker : BracketsWorker
    {
        /// <summary>
        /// All merges both stops and takes and links them with a server-side OCO. StopLosses
        /// adjusts only stops, and CoreOnOrderRemoved cancels the recorded takes when the stop goes
        /// away. The numeric values 0 and 1 are the selector item values used in Settings, so the
        /// order of members must stay in step with them.
        /// </summary>
        private enum AdjustingScope
        {
            [Description("SL/TP (server-side OCO)")]
            All,
            [Description("SL only (local OCO)")]
            StopLosses
        }

        /// <summary>
        /// Result of FindAdjustingState. CheckIfAdjustingRequired only tests for Skip, so
        /// LinkOcoRequired also starts a full AdjustSlTp run, which links the orders at its end.
        /// </summary>
        private enum AdjustingState
        {
            Skip,
            LinkOcoRequired,
            AdjustingRequired
        }

        private readonly OrderPlacingStrategy parent;

        private Symbol symbol;
        private Account account;
        private Side positionSide;
        /// <summary>
        /// Non-null while an AdjustSlTp run and its continuation are pending; it is read and
        /// written only under taskLocker.
        /// </summary>
        private Task adjustingTask;
        private Task delayedAdjustingTask;
        /// <summary>
        /// Set when a trigger arrives while a run is in progress, so the continuation checks once
        /// more after the run ends.
        /// </summary>
        private bool isRepeatRequired;
        private readonly object taskLocker;
        /// <summary>
        /// Ids of orders that FindStops and FindTakes must ignore: opposite-side orders that
        /// existed at Initialize, plus orders placed by successful requests from other sources.
        /// Removed ids come out in CoreOnOrderRemoved, and the set is locked on itself because it
        /// is changed from several threads.
        /// </summary>
        private HashSet<string> otherOrdersSet;

        private Position currentPosition;
        /// <summary>
        /// Last position quantity handled by CoreOnPositionAdded; an update with the same quantity
        /// is ignored unless a reversal is under way.
        /// </summary>
        private double previousPositionQuantity;
        private bool isSaveInitialOffsetChecked = false;
        private AdjustingScope adjustingScope = AdjustingScope.All;
        /// <summary>
        /// Offset templates passed to the adjust operations when "Save initial offset" is on. The
        /// prev fields hold the value from before a request replaced it, so a failed request can
        /// restore it.
        /// </summary>
        private SlTpHolder initialStop;
        private SlTpHolder prevInitialStop;
        private SlTpHolder initialTake;
        private SlTpHolder prevInitialTake;
        /// <summary>
        /// Id of the latest same-side order request from another source;
        /// ConnectionOnNewPerformedRequest matches a failure against it.
        /// </summary>
        private long requestId;
        /// <summary>
        /// Null means no brackets are awaited. Otherwise it holds the bracket quantity requested
        /// but not yet seen as opened. For example, a 2-lot request with both SL and TP adds 2 + 2
        /// = 4, each opened 2-lot bracket subtracts 2, and reaching 0 triggers a check.
        /// </summary>
        private double? remainingBracketsQuantity;
        /// <summary>
        /// Ids already subtracted from remainingBracketsQuantity, so repeated history entries for
        /// the same order count once.
        /// </summary>
        private HashSet<string> processedBrackets;
        /// <summary>
        /// True between a close request for the current position and its performed callback;
        /// position updates are ignored while it is set.
        /// </summary>
        private bool isPositionClosingRequested;
        private bool isPositionReversingNow;
        /// <summary>
        /// Reversal data: the request that reverses, the open price before the reversal (the mirror
        /// reference), and the size the new position must reach.
        /// </summary>
        private long reversePositionRequestId;
        private double reversePositionPrice;
        private double expectedPositionQuantity;
        /// <summary>
        /// Ids of the merged stop and takes, used for OCO linking, for reversal and for cancelling
        /// when the position closes.
        /// </summary>
        private string currentStopId;
        private HashSet<string> currentTakesIds;
        /// <summary>
        /// Result of the "Allow Link OCO" rule, read once in Initialize and kept for the worker's
        /// lifetime.
        /// </summary>
        private bool isOcoAllowed;

        public override string Name => "adjustBrackets";
        public override string VisualName => "Adjustment";
        /// <summary>
        /// Treats the take set as a single order: the getter returns any one id, and the setter
        /// replaces the whole set with one id.
        /// </summary>
        private string CurrentTakeId
        {
            get => currentTakesIds.FirstOrDefault();
            set
            {
                currentTakesIds.Clear();
                currentTakesIds.Add(value);
            }
        }

        public override IList<SettingItem> Settings
        {
            get
            {
                // The keys added here must match the keys read in the setter, or saved values are
                // not restored.
                IList<SettingItem> settings = base.Settings;

                settings.Add(new SettingItemBoolean("isSaveInitialOffsetChecked", isSaveInitialOffsetChecked)
                {
                    Text = loc._("Save initial offset"),
                    SortIndex = 10
                });
                // The selector item values 0 and 1 are cast straight back to AdjustingScope in the
                // setter.
                settings.Add(new SettingItemSelectorLocalized(
                    "adjustingScope", (int)adjustingScope,
                    new List<SelectItem>(2)
                    {
                        new(loc._(AdjustingScope.All.GetDescription()), 0),
                        new(loc._(AdjustingScope.StopLosses.GetDescription()), 1)
                    })
                {
                    Text = loc._("Apply to"),
                    SortIndex = 20
                });

                return settings;
            }
            set
            {
                // Keys that are missing from the incoming list keep the current field values.
                isSaveInitialOffsetChecked = value.GetValueOrDefault(isSaveInitialOffsetChecked, "isSaveInitialOffsetChecked");
                adjustingScope = (AdjustingScope)value.GetValueOrDefault((int)adjustingScope, "adjustingScope");
                base.Settings = value;
            }
        }

        public AdjustBracketsWorker(OrderPlacingStrategy parent, bool isActive) : base(isActive)
        {
            this.parent = parent;

            taskLocker = new object();
        }

        public override string FormatParameters()
        {
            return $"Save initial offset: {isSaveInitialOffsetChecked}";
        }

        /// <summary>
        /// Requires at least one SL or TP and at most one of each. One SL with no TP passes; two
        /// TPs throw.
        /// </summary>
        public override void Validate(PlaceOrderRequestParameters requestParameters)
        {
            if (!requestParameters.StopLossItems.Any() && !requestParameters.TakeProfitItems.Any())
            {
                throw new ArgumentException("SL and/or TP settings required, but not set");
            }

            if (requestParameters.StopLossItems.Count > 1 || requestParameters.TakeProfitItems.Count > 1)
            {
                throw new AggregateException("Multiple SL/TP does not allowed");
            }
        }

        public override void Initialize(PlaceOrderRequestParameters requestParameters)
        {
            symbol = requestParameters.Symbol;
            account = requestParameters.Account;
            positionSide = requestParameters.Side;
            initialStop = requestParameters.StopLoss;
            initialTake = requestParameters.TakeProfit;
            // Checked once here; rule changes later do not affect this worker.
            isOcoAllowed = Core.Instance.RulesManager.IsAllowed("Allow Link OCO", account, symbol).Status == TradingOperationStatus.Success;

            // Snapshot of opposite-side orders that existed before the strategy, so they are never
            // merged into its brackets.
            otherOrdersSet = new HashSet<string>(
                Core.Instance.Orders.Where(o => symbol.IsSameAs(o.Symbol) && o.Account.Equals(account) && o.Side != positionSide)
                    .Select(o => o.Id));
            currentTakesIds = [];
            processedBrackets = [];

            Core.Instance.PositionAdded += CoreOnPositionAdded;
            Core.Instance.PositionRemoved += CoreOnPositionRemoved;
            Core.Instance.OrdersHistoryAdded += CoreOnOrdersHistoryAdded;
            Core.Instance.OrderRemoved += CoreOnOrderRemoved;

            // The request events are only attached when the symbol has a connection, and Dispose
            // detaches them under the same condition.
            if (symbol?.Connection != null)
            {
                symbol.Connection.NewRequest += ConnectionOnNewRequest;
                symbol.Connection.NewPerformedRequest += ConnectionOnNewPerformedRequest;
            }
        }

        public override void Dispose()
        {
            Core.Instance.PositionAdded -= CoreOnPositionAdded;
            Core.Instance.PositionRemoved -= CoreOnPositionRemoved;
            Core.Instance.OrdersHistoryAdded -= CoreOnOrdersHistoryAdded;
            Core.Instance.OrderRemoved -= CoreOnOrderRemoved;

            if (symbol?.Connection != null)
            {
                symbol.Connection.NewRequest -= ConnectionOnNewRequest;
                symbol.Connection.NewPerformedRequest -= ConnectionOnNewPerformedRequest;
            }
        }

        /// <summary>
        /// Returns early without a position or a started strategy, and skips when
        /// FindAdjustingState finds nothing to do. Otherwise it starts AdjustSlTp unless a run is
        /// already active; in that case it only asks for a repeat.
        /// </summary>
        private void CheckIfAdjustingRequired(string callerName)
        {
            if (currentPosition == null || parent.State != OrderPlacingStrategyState.Started)
            {
                return;
            }

            var stops = FindStops(currentPosition, otherOrdersSet);
            var takes = FindTakes(currentPosition, otherOrdersSet);
            Log($"Check if adjusting required... ({callerName})", StrategyLoggingLevel.Trace);

            var state = FindAdjustingState(stops, takes, currentPosition.Quantity);

            if (state == AdjustingState.Skip)
            {
                return;
            }

            // Several triggers during one run collapse into a single repeat, because
            // isRepeatRequired is a flag and not a counter.
            lock (taskLocker)
            {
                isRepeatRequired = adjustingTask != null;
                adjustingTask ??= Task.Run(AdjustSlTp).ContinueWith(_ =>
                {
                    lock (taskLocker)
                    {
                        adjustingTask = null;
                        if (!isRepeatRequired)
                        {
                            return;
                        }

                        Log("Repeating required...", StrategyLoggingLevel.Trace);
                        isRepeatRequired = false;
                    }

                    // The repeat runs outside the lock and evaluates the orders afresh, so it may
                    // end in Skip.
                    CheckIfAdjustingRequired(callerName + " (repeating)");
                });
            }
        }

        /// <summary>
        /// Exceptions are logged and not rethrown, so a failed run still reaches the continuation
        /// in CheckIfAdjustingRequired, which clears adjustingTask.
        /// </summary>
        private void AdjustSlTp()
        {
            try
            {
                if (parent.State != OrderPlacingStrategyState.Started)
                {
                    Log($"Strategy was finished, adjusting will be skipped", StrategyLoggingLevel.Trace);
                    return;
                }

                // Queried again because orders may have changed between the check and this
                // background run.
                var stops = FindStops(currentPosition, otherOrdersSet);
                var takes = FindTakes(currentPosition, otherOrdersSet);

                Log($"Try adjust SL/TP. {stops.Count} stops and {takes.Count} takes founded", StrategyLoggingLevel.Trace);

                if (!stops.Any() && !takes.Any())
                {
                    return;
                }

                if (stops.Any())
                {
                    AdjustStopLoss(stops);
                }
                else if (takes.Count > 1)
                {
                    // With no stops, the take nearest the open price (lowest for a long, highest
                    // for a short) is treated as a stop if its order type differs from every other
                    // take. For example, a long opened at 100 with sell limits at 110 and 112 and
                    // a sell stop at 103: the stop at 103 is adjusted as the stop loss and the
                    // limits as takes.
                    var ordered = takes.OrderBy(o => o.GetExecutionPrice()).ToList();
                    var slOrder = currentPosition.Side == Side.Buy ? ordered.First() : ordered.Last();

                    ordered.Remove(slOrder);

                    if (ordered.All(o => o.OrderTypeId != slOrder.OrderTypeId))
                    {
                        takes.Remove(slOrder);
                        AdjustStopLoss([slOrder]);
                    }
                }

                if (takes.Any())
                {
                    if (adjustingScope == AdjustingScope.All)
                    {
                        AdjustTakeProfit(takes);
                    }
                    else
                    {
                        // In StopLosses scope takes are left alone; only their ids are recorded so
                        // they can be cancelled when the stop is removed.
                        currentTakesIds = [.. takes.Select(o => o.Id)];
                    }
                }

                if (isOcoAllowed && adjustingScope == AdjustingScope.All)
                {
                    TryLinkOCO();
                }
            }
            catch (Exception ex)
            {
                Log(ex.GetFullMessageRecursive() ?? "", StrategyLoggingLevel.Error);
                Core.Instance.Loggers.Log(ex);
            }
            finally
            {
                Log("Adjusting finished", StrategyLoggingLevel.Trace);
            }
        }

        /// <summary>
        /// Passes every found stop to the platform's adjust operation, with the initial stop as an
        /// offset template only when the option is on. A successful result value becomes the
        /// current stop id; on error the previous id is kept.
        /// </summary>
        private void AdjustStopLoss(IList<Order> orders)
        {
            var result = Core.Instance.AdvancedTradingOperations.AdjustStopLoss(
                currentPosition,
                orders,
                isSaveInitialOffsetChecked ? initialStop : null,
                sendingSource: "AdvancedBracketsPlacingStrategy");

            if (result.Status == AdvancedTradingOperationResultStatus.Error)
            {
                Log("Stops adjusting error: " + result.Message, StrategyLoggingLevel.Error);
                return;
            }

            currentStopId = result.Value.ToString();
            Log("Stops adjusted. Result order id = " + currentStopId, StrategyLoggingLevel.Trace);
        }

        /// <summary>
        /// Same flow as AdjustStopLoss for takes; a successful result replaces all recorded take
        /// ids with the single merged one.
        /// </summary>
        private void AdjustTakeProfit(IList<Order> orders)
        {
            var result = Core.Instance.AdvancedTradingOperations.AdjustTakeProfit(
                currentPosition,
                orders,
                isSaveInitialOffsetChecked ? initialTake : null,
                sendingSource: "AdvancedBracketsPlacingStrategy");

            if (result.Status == AdvancedTradingOperationResultStatus.Error)
            {
                Log("Takes adjusting error: " + result.Message, StrategyLoggingLevel.Error);
                return;
            }

            CurrentTakeId = result.Value.ToString();
            Log("Takes adjusted. Result order id = " + CurrentTakeId, StrategyLoggingLevel.Trace);
        }

        /// <summary>
        /// Handles new and updated positions, and is also called from
        /// ConnectionOnNewPerformedRequest once a close request completes. It finishes a pending
        /// reversal and then schedules a delayed adjusting check.
        /// </summary>
        private void CoreOnPositionAdded(Position position)
        {
            if (!IsOurPosition(position))
            {
                return;
            }

            // Stored before the closing check, so the handler that runs after the close request
            // sees the latest position.
            currentPosition = position;

            if (isPositionClosingRequested)
            {
                return;
            }

            if (!isPositionReversingNow && Math.Abs(previousPositionQuantity - currentPosition.Quantity) < double.Epsilon)
            {
                return;
            }

            Log($"Position quantity updated. " +
                $"Previous quantity = {currentPosition.Symbol.FormatQuantity(previousPositionQuantity)}, " +
                $"current quantity = {currentPosition.Symbol.FormatQuantity(currentPosition.Quantity)}",
                StrategyLoggingLevel.Trace);

            previousPositionQuantity = currentPosition.Quantity;

            if (isPositionReversingNow)
            {
                // A reversal counts as finished only when the position is on the new side with the
                // expected size. For example, long 1 then sell market 3 gives an expected short of
                // 2.
                if (currentPosition.Side != positionSide || Math.Abs(expectedPositionQuantity - currentPosition.Quantity) > double.Epsilon)
                {
                    return;
                }

                Log("Reverse position finished", StrategyLoggingLevel.Trace);

                if (!string.IsNullOrEmpty(currentStopId))
                {
                    // The recorded brackets are mirrored onto the new side, and the stored ids are
                    // replaced by the ids of the new orders.
                    currentStopId = ReverseBracket(currentStopId);
                }

                if (currentTakesIds.Any())
                {
                    var newIds = new List<string>();
                    foreach (var id in currentTakesIds)
                    {
                        newIds.Add(ReverseBracket(id));
                    }
                    currentTakesIds = [.. newIds];
                }

                if (isOcoAllowed && adjustingScope == AdjustingScope.All)
                {
                    // Run on the pool because TryLinkOCO can poll for up to 5 seconds.
                    Task.Run(TryLinkOCO);
                }

                isPositionReversingNow = false;
            }

            // Updates within the 2000 ms window share one check, giving new brackets time to
            // appear before the orders are examined.
            if (delayedAdjustingTask == null)
            {
                const int adjustDelayMs = 2000;

                delayedAdjustingTask = Task.Delay(adjustDelayMs).ContinueWith(_ =>
                {
                    CheckIfAdjustingRequired($"{nameof(CoreOnPositionAdded)} after {adjustDelayMs}ms delay");
                    delayedAdjustingTask = null;
                });
            }
        }

        /// <summary>
        /// Ignored during a reversal, because the old position disappears as part of it. Otherwise
        /// finishing is requested at once, and the brackets are cancelled after 1 second.
        /// </summary>
        private void CoreOnPositionRemoved(Position position)
        {
            if (!IsOurPosition(position) || isPositionReversingNow)
            {
                return;
            }

            Task.Delay(1000).ContinueWith(_ =>
            {
                CancelCurrentBrackets();
            });

            OnFinishRequested();
        }

        /// <summary>
        /// Subtracts each newly opened bracket of this position from the awaited quantity. The
        /// check runs only when the total reaches exactly zero, and nothing is counted while no
        /// brackets are awaited (null).
        /// </summary>
        private void CoreOnOrdersHistoryAdded(OrderHistory orderHistory)
        {
            try
            {
                if (orderHistory.Status == OrderStatus.Opened && remainingBracketsQuantity.HasValue
                    && !processedBrackets.Contains(orderHistory.Id) && IsOurBracket(orderHistory))
                {
                    processedBrackets.Add(orderHistory.Id);
                    remainingBracketsQuantity = remainingBracketsQuantity - orderHistory.RemainingQuantity;
                    Log($"Process new bracket ({orderHistory}). Quantity = {orderHistory.RemainingQuantity}; Remaining brackets quantity = {remainingBracketsQuantity}",
                        StrategyLoggingLevel.Trace);

                    if (remainingBracketsQuantity == 0)
                    {
                        remainingBracketsQuantity = null;
                        CheckIfAdjustingRequired(nameof(CoreOnOrdersHistoryAdded));
                    }
                }
            }
            catch (Exception ex)
            {
                Log(ex.GetFullMessageRecursive(), StrategyLoggingLevel.Error);
            }
        }

        /// <summary>
        /// Any removed order leaves otherOrdersSet so its id is no longer excluded.
        /// </summary>
        private void CoreOnOrderRemoved(Order order)
        {
            lock (otherOrdersSet)
                otherOrdersSet.Remove(order.Id);

            // In StopLosses scope the takes are not in an OCO group, so removing the stop cancels
            // them here, acting as a local OCO.
            if (adjustingScope == AdjustingScope.StopLosses && currentStopId == order.Id)
            {
                var idsToCancel = currentTakesIds.ToList();
                if (idsToCancel.Any())
                {
                    Log($"Stop removed. {idsToCancel.Count} takes will be cancelled", StrategyLoggingLevel.Trace);
                    foreach (var id in idsToCancel)
                    {
                        CancelOrderById(id);
                    }
                }
                else
                {
                    Log("Can't find any takes for cancelling", StrategyLoggingLevel.Trace);
                }
            }
        }

        /// <summary>
        /// Sorts incoming requests for this symbol into close requests, the strategy's own
        /// placements, same-side additions and reversals, and updates the awaited bracket quantity
        /// and the offset templates.
        /// </summary>
        private void ConnectionOnNewRequest(object sender, RequestEventArgs e)
        {
            // Matched by reference to the current position object.
            if (currentPosition != null && e.RequestParameters is ClosePositionRequestParameters closePositionRequest
                && ReferenceEquals(closePositionRequest.Position, currentPosition))
            {
                isPositionClosingRequested = true;
                return;
            }

            // The strategy's own placements, such as those from ReverseBracket, are counted here
            // because TryGetRequestParameters below rejects requests from this sending source.
            if (e.RequestParameters is PlaceOrderRequestParameters placeOrderRequest && e.RequestParameters.SendingSource == "AdvancedBracketsPlacingStrategy")
            {
                IncreaseRemainingBracketQuantity(placeOrderRequest.Quantity);
            }

            if (!TryGetRequestParameters(e.RequestParameters, out var requestParameters))
            {
                return;
            }

            // A modify request cancels any pending wait for brackets.
            if (requestParameters.Type == RequestType.ModifyOrder)
            {
                remainingBracketsQuantity = null;
            }

            // A same-side request adds to the position, so its SL and TP quantities are awaited
            // before adjusting.
            if (requestParameters.Side == positionSide)
            {
                requestId = requestParameters.RequestId;

                if (requestParameters.StopLoss != null)
                {
                    IncreaseRemainingBracketQuantity(requestParameters.Quantity);

                    // The old value is kept before a possible replacement so a failed request can
                    // restore it.
                    prevInitialStop = initialStop;
                    if (initialStop == null)
                    {
                        initialStop = requestParameters.StopLoss;
                    }
                }

                // Takes are awaited only in All scope, because in StopLosses scope IsOurBracket
                // never counts them.
                if (adjustingScope == AdjustingScope.All && requestParameters.TakeProfit != null)
                {
                    IncreaseRemainingBracketQuantity(requestParameters.Quantity);

                    prevInitialTake = initialTake;
                    if (initialTake == null)
                    {
                        initialTake = requestParameters.TakeProfit;
                    }
                }

                if (remainingBracketsQuantity.HasValue)
                {
                    Log($"Process new request. Remaining brackets quantity = {remainingBracketsQuantity}", StrategyLoggingLevel.Trace);
                }
            }
            else
            {
                // An opposite-side market request larger than the position reverses it. For
                // example, long 2 and sell market 5 gives reversing with an expected size of 3.
                isPositionReversingNow = currentPosition != null
                                         && requestParameters.OrderType.Behavior == OrderTypeBehavior.Market
                                         && requestParameters.Quantity > currentPosition.Quantity;

                if (isPositionReversingNow)
                {
                    Log("Reverse position requested", StrategyLoggingLevel.Trace);

                    // The reversing request's own SL/TP items are cleared; the existing brackets
                    // are mirrored by ReverseBracket instead.
                    requestParameters.StopLossItems.Clear();
                    requestParameters.TakeProfitItems.Clear();
                    positionSide = requestParameters.Side;
                    reversePositionRequestId = requestParameters.RequestId;
                    reversePositionPrice = currentPosition.OpenPrice;
                    expectedPositionQuantity = requestParameters.Quantity - currentPosition.Quantity;
                }
            }
        }

        /// <summary>
        /// Handles completed requests: re-runs position handling after a close, records ids of
        /// orders placed by other sources, and rolls back state after failures.
        /// </summary>
        private void ConnectionOnNewPerformedRequest(object sender, PerformedRequestEventArgs e)
        {
            // Position updates skipped during the close are handled now with the stored position.
            if (isPositionClosingRequested && e.RequestParameters is ClosePositionRequestParameters)
            {
                isPositionClosingRequested = false;
                if (currentPosition != null)
                {
                    CoreOnPositionAdded(currentPosition);
                }
                return;
            }

            if (!TryGetRequestParameters(e.RequestParameters, out var requestParameters))
            {
                return;
            }

            if (e.RequestResult is not TradingOperationResult result)
            {
                return;
            }

            if (result.Status == TradingOperationResultStatus.Success)
            {
                // Successful modifications of our own brackets are not recorded. Any other order
                // that was placed successfully is added to otherOrdersSet, so FindStops and
                // FindTakes exclude it. Requests are performed on the caller's thread and orders are
                // removed on the core's, so the set is changed under its lock.
                if (requestParameters is ModifyOrderRequestParameters modifyOrderRequestParameters
                    && (modifyOrderRequestParameters.OrderId == currentStopId || currentTakesIds.Contains(modifyOrderRequestParameters.OrderId)))
                {
                    return;
                }

                if (!string.IsNullOrEmpty(result.OrderId))
                {
                    lock (otherOrdersSet)
                        otherOrdersSet.Add(result.OrderId);
                }

                return;
            }

            // The tracked same-side request failed, so the bracket wait is dropped and the offset
            // templates are restored.
            if (requestId == requestParameters.RequestId && requestParameters.Side == positionSide)
            {
                remainingBracketsQuantity = null;

                if (requestParameters.StopLoss != null)
                {
                    initialStop = prevInitialStop;
                }

                if (adjustingScope == AdjustingScope.All && requestParameters.TakeProfit != null)
                {
                    initialTake = prevInitialTake;
                }
            }

            // The reversal request failed, so the side is taken back from the current position.
            if (isPositionReversingNow && reversePositionRequestId == requestParameters.RequestId)
            {
                if (currentPosition != null)
                {
                    positionSide = currentPosition.Side;
                }
                isPositionReversingNow = false;
            }
        }

        /// <summary>
        /// A null quantity starts from 0, so the first request begins a new wait.
        /// </summary>
        private void IncreaseRemainingBracketQuantity(double quantity)
        {
            remainingBracketsQuantity ??= 0;
            remainingBracketsQuantity += quantity;
            Log($"Increase remaining quantity: {remainingBracketsQuantity}", StrategyLoggingLevel.Trace);
        }

        private bool IsOurPosition(Position position)
        {
            if (!symbol.IsSameAs(position.Symbol))
            {
                return false;
            }

            if (!account.Equals(position.Account))
            {
                return false;
            }

            return true;
        }

        /// <summary>
        /// Counts only non-market orders on this symbol and account, opposite to positionSide; in
        /// StopLosses scope only stop-behaviour orders count. When OCO is allowed, the order must
        /// also carry a group id.
        /// </summary>
        private bool IsOurBracket(IOrder order)
        {
            if (order.OrderType.Behavior != OrderTypeBehavior.Market && symbol.IsSameAs(order.Symbol)
                && account.Equals(order.Account) && positionSide != order.Side)
            {
                if (adjustingScope == AdjustingScope.All || order.OrderType.Behavior == OrderTypeBehavior.Stop)
                {
                    return !isOcoAllowed || !string.IsNullOrEmpty(order.GroupId);
                }
            }

            return false;
        }

        /// <summary>
        /// Accepts only order requests for this symbol and account that the strategy did not send
        /// itself.
        /// </summary>
        private bool TryGetRequestParameters(RequestParameters parameters, out OrderRequestParameters result)
        {
            result = null;

            if (parameters is not OrderRequestParameters orderRequestParameters)
            {
                return false;
            }

            if (orderRequestParameters.SendingSource != "AdvancedBracketsPlacingStrategy"
                && symbol.IsSameAs(orderRequestParameters.Symbol) && orderRequestParameters.Account.Equals(account))
            {
                result = orderRequestParameters;
                return true;
            }

            return false;
        }

        /// <summary>
        /// Also records the ids of orders that already match, so the later cancel, link and reverse
        /// steps know them even when adjusting is skipped. For example, in All scope one stop and
        /// one take both sized to the position give LinkOcoRequired unless both share a non-empty
        /// group id, which gives Skip.
        /// </summary>
        private AdjustingState FindAdjustingState(IList<Order> stops, IList<Order> takes, double quantity)
        {
            if (adjustingScope == AdjustingScope.StopLosses)
            {
                if (!stops.Any())
                {
                    Log("Adjusting will be skipped because there are no SL orders", StrategyLoggingLevel.Trace);
                    return AdjustingState.Skip;
                }

                if (stops.Count == 1 && Math.Abs(stops.First().RemainingQuantity - quantity) < double.Epsilon)
                {
                    currentStopId = stops.First().Id;
                    Log("Adjusting will be skipped because there is only one SL with correct quantity: " + stops.First().Symbol.FormatQuantity(stops.First().RemainingQuantity),
                        StrategyLoggingLevel.Trace);
                    return AdjustingState.Skip;
                }
            }
            else
            {
                if (!stops.Any() && !takes.Any())
                {
                    Log("Adjusting will be skipped because there are no SL and TP", StrategyLoggingLevel.Trace);
                    return AdjustingState.Skip;
                }

                if (stops.Count == 1 && !takes.Any() && Math.Abs(stops.First().RemainingQuantity - quantity) < double.Epsilon)
                {
                    currentStopId = stops.First().Id;
                    Log("Adjusting will be skipped because there is only SL with correct quantity: " + stops.First().Symbol.FormatQuantity(stops.First().RemainingQuantity),
                        StrategyLoggingLevel.Trace);
                    return AdjustingState.Skip;
                }

                if (!stops.Any() && takes.Count == 1 && Math.Abs(takes.First().RemainingQuantity - quantity) < double.Epsilon)
                {
                    CurrentTakeId = takes.First().Id;
                    Log("Adjusting will be skipped because there is only TP with correct quantity: " + takes.First().Symbol.FormatQuantity(takes.First().RemainingQuantity),
                        StrategyLoggingLevel.Trace);
                    return AdjustingState.Skip;
                }

                if (stops.Count == 1 && takes.Count == 1)
                {
                    var stop = stops.First();
                    var take = takes.First();
                    if (Math.Abs(stop.RemainingQuantity - quantity) < double.Epsilon && Math.Abs(take.RemainingQuantity - quantity) < double.Epsilon)
                    {
                        currentStopId = stop.Id;
                        CurrentTakeId = take.Id;
                        if (!string.IsNullOrEmpty(stop.GroupId) && !string.IsNullOrEmpty(take.GroupId) && stop.GroupId == take.GroupId)
                        {
                            Log("Adjusting will be skipped because OCO group with correct quantity already exists", StrategyLoggingLevel.Trace);
                            return AdjustingState.Skip;
                        }
                        else
                        {
                            Log("Adjusting will be skipped, but link OCO required", StrategyLoggingLevel.Trace);
                            return AdjustingState.LinkOcoRequired;
                        }
                    }
                }
            }

            Log("Adjusting required", StrategyLoggingLevel.Trace);
            return AdjustingState.AdjustingRequired;
        }

        /// <summary>
        /// Opposite-side orders priced on the losing side of the open price. For a long opened at
        /// 100, a sell at 95 is a stop and a sell at 105 is a take; an order priced exactly at 100
        /// is in neither list.
        /// </summary>
        private static IList<Order> FindStops(Position position, HashSet<string> existingOrders)
        {
            return Core.Instance.Orders
                .Where(o => !existingOrders.Contains(o.Id) && position.Symbol.IsSameAs(o.Symbol) && o.Account.Equals(position.Account) &&
                            o.Side != position.Side && (o.Side == Side.Buy ? o.GetExecutionPrice() > position.OpenPrice : o.GetExecutionPrice() < position.OpenPrice))
                .ToList();
        }

        /// <summary>
        /// Mirror of FindStops: opposite-side orders priced on the profitable side of the open
        /// price.
        /// </summary>
        private static IList<Order> FindTakes(Position position, HashSet<string> existingOrders)
        {
            return Core.Instance.Orders
                .Where(o => !existingOrders.Contains(o.Id) && position.Symbol.IsSameAs(o.Symbol) && o.Account.Equals(position.Account) &&
                            o.Side != position.Side && (o.Side == Side.Buy ? o.GetExecutionPrice() < position.OpenPrice : o.GetExecutionPrice() > position.OpenPrice))
                .ToList();
        }

        /// <summary>
        /// Cancels the recorded stop and takes and clears their ids.
        /// </summary>
        private void CancelCurrentBrackets()
        {
            if (!string.IsNullOrEmpty(currentStopId))
            {
                Log("Position closed. Try cancel stop (" + currentStopId + ")", StrategyLoggingLevel.Trace);
                CancelOrderById(currentStopId);
                currentStopId = null;
            }

            if (currentTakesIds.Any())
            {
                Log($"Position closed. Try cancel {currentTakesIds.Count} takes", StrategyLoggingLevel.Trace);
                foreach (var id in currentTakesIds)
                {
                    CancelOrderById(id);
                }
                CurrentTakeId = null;
            }
        }

        /// <summary>
        /// An id that no longer resolves to an order is ignored.
        /// </summary>
        private void CancelOrderById(string orderId)
        {
            var order = Core.Instance.GetOrderById(orderId, symbol?.ConnectionId);
            order?.Cancel("AdvancedBracketsPlacingStrategy");
        }

        /// <summary>
        /// Links the recorded stop and takes into one OCO group on the position's connection; it
        /// does nothing unless both ids are known.
        /// </summary>
        private void TryLinkOCO()
        {
            if (string.IsNullOrEmpty(currentStopId) || !currentTakesIds.Any())
            {
                return;
            }

            Order stopLoss = null;
            var takesIds = currentTakesIds.ToList();
            var takes = new List<IOrder>();

            Log("Try link OCO. Stop id: " + currentStopId + ", Takes ids: " + string.Join(", ", takesIds), StrategyLoggingLevel.Trace);

            // In some cases orders collection is not updated immediately after adding.

            var cts = new CancellationTokenSource(TimeSpan.FromSeconds(5));

            // This polls every 100 ms for up to 5 seconds. The loop continues while the stop
            // is missing or fewer takes than ids were found; polling stops once both are found.
            // Takes are collected afresh on every pass.
            do
            {
                takes.Clear();
                foreach (var takeId in takesIds)
                {
                    var orderById = Core.Instance.GetOrderById(takeId, currentPosition.ConnectionId);
                    if (orderById != null)
                    {
                        takes.Add(orderById);
                    }
                }

                stopLoss = Core.Instance.GetOrderById(currentStopId, currentPosition.ConnectionId);

                Task.Delay(100, cts.Token).Wait(cts.Token);
            }
            while ((stopLoss == null || takes.Count < takesIds.Count) && !cts.IsCancellationRequested);

            // Linking is skipped when any order is missing, when the stop's total quantity differs
            // from the sum of the takes, or when every take already shares the stop's non-empty
            // group id.
            if (stopLoss == null || takes.Count < takesIds.Count || Math.Abs(stopLoss.TotalQuantity - takes.Sum(t => t.TotalQuantity)) > double.Epsilon ||
                (!string.IsNullOrEmpty(stopLoss.GroupId) && takes.All(t => t.GroupId == stopLoss.GroupId)))
            {
                Log("OCO linking skipped", StrategyLoggingLevel.Trace);
                return;
            }

            Core.Instance.SendCustomRequest(currentPosition.ConnectionId, new LinkOCORequestParameters
            {
                OrdersToLink = [.. takes, stopLoss]
            });
        }

        /// <summary>
        /// Applies the tick distance between the old order price and the pre-reversal open price to
        /// the new open price, rounds the result to tick size, and places the same order on the
        /// opposite side with its remaining quantity. A missing symbol, order or price returns
        /// null.
        /// </summary>
        private string ReverseBracket(string orderId)
        {
            Log("Reverse bracket " + orderId + "...", StrategyLoggingLevel.Trace);

            if (symbol == null)
            {
                Log("Symbol is null", StrategyLoggingLevel.Error);
                return null;
            }

            var oldOrder = Core.Instance.GetOrderById(orderId, symbol.ConnectionId);
            if (oldOrder == null)
            {
                Log("Can't find order by id " + orderId, StrategyLoggingLevel.Error);
                return null;
            }

            var oldExecutionPrice = oldOrder.GetExecutionPrice();
            if (double.IsNaN(oldExecutionPrice))
            {
                Log($"Can't get execution price for order {oldOrder}", StrategyLoggingLevel.Trace);
                return null;
            }

            var oldTicks = symbol.CalculateTicks(oldExecutionPrice, reversePositionPrice);
            var reversedPrice = symbol.CalculatePrice(currentPosition.OpenPrice, oldTicks);
            var newExecutionPrice = symbol.RoundPriceToTickSize(reversedPrice);

            var placeOrderRequestParameters = new PlaceOrderRequestParameters(oldOrder)
            {
                Side = oldOrder.Side == Side.Buy ? Side.Sell : Side.Buy,
                Quantity = oldOrder.RemainingQuantity
            };
            placeOrderRequestParameters.SetExecutionPrice(newExecutionPrice);

            // The old order is cancelled first; a failed cancel is only logged, and the new order
            // is still placed.
            var cancellingResult = oldOrder.Cancel(sendingSource: "AdvancedBracketsPlacingStrategy");

            if (cancellingResult.Status != TradingOperationResultStatus.Success)
            {
                Log($"Cancel order error: {cancellingResult.Message}. Order {oldOrder}", StrategyLoggingLevel.Error);
            }

            Log($"Place new bracket {placeOrderRequestParameters}", StrategyLoggingLevel.Trace);

            var placingResult = Core.Instance.PlaceOrder(placeOrderRequestParameters);

            if (placingResult.Status == TradingOperationResultStatus.Success)
            {
                Log("Bracket placed successfully. " + placingResult.OrderId, StrategyLoggingLevel.Trace);
            }
            else
            {
                Log($"Place order error: {placingResult.Message}. Parameters {placeOrderRequestParameters}", StrategyLoggingLevel.Error);
            }

            // The returned id replaces the stored bracket id in CoreOnPositionAdded.
            return placingResult.OrderId;
        }
    }
}
