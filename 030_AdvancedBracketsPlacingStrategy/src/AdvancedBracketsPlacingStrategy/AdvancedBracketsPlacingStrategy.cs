/*
 * Places one initial order and then keeps the placing thread blocked until a finish signal
 * arrives, while bracket workers attached to the strategy handle the follow-up. OnPlaceOrder runs
 * Validate, then Initialize, then places the order and waits on finishEvent; Clear always runs
 * afterwards to unsubscribe, release the symbol registration and dispose active workers. A finish
 * can come from OnCancel, from any worker's FinishRequested event, or from the initial order being
 * refused or cancelled with nothing filled. A static set shared by all instances allows only one
 * running strategy per symbol.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using AdvancedBracketsPlacingStrategy.Abstractions;
using AdvancedBracketsPlacingStrategy.Models;
using AdvancedBracketsPlacingStrategy.Workers;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Modules;

namespace AdvancedBracketsPlacingStrategy
{
    public class AdvancedBracketsPlacingStrategy : OrderPlacingStrategy
    {
        /// <summary>
        /// Shared by every instance; holds the symbol id and, when available, the trading symbol id
        /// of each running strategy, and is touched only under locker.
        /// </summary>
        private static readonly HashSet<string> workingStrategiesSymbols = new();
        private static readonly object locker = new();

        private readonly List<BracketsWorker> workers;

        /// <summary>
        /// Created fresh in Initialize and null before the first run, so Finish before Initialize
        /// does nothing thanks to the null-conditional call.
        /// </summary>
        private ManualResetEvent finishEvent;

        // Strategy parameters
        private Symbol symbol;
        private Account account;
        private string orderTypeId;
        private Side side;
        private double quantity;

        // Runtime
        private string initialOrderId;

        /// <summary>
        /// Re-evaluated on every enumeration, so Validate, Initialize, FormatParameters and Clear
        /// each see the IsActive flags as they are at that moment.
        /// </summary>
        private IEnumerable<BracketsWorker> ActiveWorkers => this.workers.Where(w => w.IsActive);

        public AdvancedBracketsPlacingStrategy()
        {
            this.Name = "Advanced SL/TP";

            // Add bracket workers
            this.workers = [
                new AdjustBracketsWorker(this, true),
                new AdvancedTrailingStopWorker(false),
            ];

            // Handlers are attached once for the strategy's lifetime: log lines get the worker's
            // VisualName prefix, and a finish request releases the wait in OnPlaceOrder.
            foreach (var worker in this.workers)
            {
                worker.NewLog += (sender, e) =>
                {
                    if (sender is not BracketsWorker workerSender)
                    {
                        return;
                    }

                    this.Log($"{workerSender.VisualName}: {e.Message}", e.LoggingLevel);
                };
                worker.FinishRequested += (sender, e) => this.Finish();
            }
        }

        public override IList<SettingItem> Settings
        {
            get
            {
                // Worker settings are appended after the base settings, with SortIndex counting up
                // across all workers in list order.
                var settings = base.Settings;

                var sortIndex = 0;

                for (var i = 0; i < this.workers.Count; i++)
                {
                    // Show worker settings depending on worker is active
                    var worker = this.workers[i];
                    // Each worker's settings are shown only while that worker's own "isActive" +
                    // Name setting is true.
                    var relationCondition = new SettingItemRelationVisibility("isActive" + worker.Name, true);

                    var workerSettings = worker.Settings;

                    // The first worker gets no separator group, so its items sit ungrouped; later
                    // workers are grouped under their VisualName.
                    var separatorGroup = i == 0 ? null : new SettingItemSeparatorGroup(worker.VisualName, 0);
                    foreach (var settingItem in workerSettings)
                    {
                        settingItem.SortIndex = sortIndex++;
                        settingItem.SeparatorGroup = separatorGroup;

                        // The toggle still gets its SortIndex and group, but no visibility
                        // relation; relating it to itself would hide it once switched off.
                        if (settingItem.Name.StartsWith("isActive"))
                        {
                            continue;
                        }

                        // No relation means the active condition alone; an existing multiple
                        // relation is forced to And with the active condition inserted first; a
                        // single relation is wrapped with the active condition in a new And
                        // relation.
                        switch (settingItem.Relation)
                        {
                            case null:
                                settingItem.Relation = relationCondition;
                                break;
                            case SettingItemMultipleRelation multipleRelation:
                                multipleRelation.MultipleRelationCondition = MultipleRelationCondition.And;
                                multipleRelation.InsertRelation(0, relationCondition);
                                break;
                            default:
                                settingItem.Relation = new SettingItemMultipleRelation(relationCondition, settingItem.Relation)
                                {
                                    MultipleRelationCondition = MultipleRelationCondition.And,
                                };
                                break;
                        }
                    }

                    settings.AddRange(workerSettings);
                }

                return settings;
            }
            set
            {
                // Every worker and the base all receive the same full list.
                foreach (var worker in this.workers)
                {
                    worker.Settings = value;
                }

                base.Settings = value;
            }
        }

        /// <summary>
        /// Two active workers yield their strings joined by one space; with none active the result
        /// is an empty string.
        /// </summary>
        public override string FormatParameters() => string.Join(' ', this.ActiveWorkers.Select(w => w.FormatParameters()));

        protected override void OnPlaceOrder(PlaceOrderRequestParameters placeOrderRequest)
        {
            // Runs before the try block, so a rejected request never reaches Clear and cannot
            // remove a registration owned by another running strategy.
            this.Validate(placeOrderRequest);

            // Prepare workers
            // Place main order and connect on its complete event
            try
            {
                this.Initialize(placeOrderRequest);

                // Place initial order
                var result = Core.Instance.PlaceOrder(placeOrderRequest);

                if (result.Status == TradingOperationResultStatus.Success)
                {
                    this.initialOrderId = result.OrderId;
                    this.Log("Order placed successfully. OrderId = " + result.OrderId, StrategyLoggingLevel.Trading);
                    // Blocks until Finish sets the event; the finally block then cleans up.
                    this.finishEvent.WaitOne();
                }
                else
                {
                    // No wait on failure; Clear runs at once.
                    this.Log("Order placing failure. Error = " + result.Message, StrategyLoggingLevel.Error);
                }
            }
            finally
            {
                this.Clear();
            }
        }

        private void Validate(PlaceOrderRequestParameters request)
        {
            foreach (var worker in ActiveWorkers)
            {
                worker.Validate(request);
            }

            lock (locker)
            {
                // Add returns false for an id already present. Because the trading symbol id is
                // registered too, a later request for that id is rejected as well.
                if (!workingStrategiesSymbols.Add(request.SymbolId))
                {
                    throw new InvalidOperationException($"There is already running strategy for {request.SymbolId}. Only one strategy can be running for each symbol");
                }

                if (request.Symbol.TryGetTradingSymbolId(out var tradingSymbolId))
                {
                    workingStrategiesSymbols.Add(tradingSymbolId);
                }
            }
        }

        private void Initialize(PlaceOrderRequestParameters placeOrderRequest)
        {
            this.symbol = placeOrderRequest.Symbol;
            this.account = placeOrderRequest.Account;
            this.orderTypeId = placeOrderRequest.OrderTypeId;
            this.side = placeOrderRequest.Side;
            this.quantity = placeOrderRequest.Quantity;

            // A new unsignalled event per run, so a signal from an earlier run cannot end this
            // one.
            this.finishEvent = new ManualResetEvent(false);

            // Start worker's processing
            foreach (var worker in this.ActiveWorkers)
            {
                worker.Initialize(placeOrderRequest);
            }

            // Subscribed before the order is placed, so a history entry for the initial order
            // arriving right after placement is not missed.
            Core.Instance.OrdersHistoryAdded += this.CoreOnOrdersHistoryAdded;
        }

        protected override void OnCancel() => this.Finish();

        private void Clear()
        {
            // Setting an already-set event is harmless, so Clear can call Finish whatever ended
            // the wait.
            this.Finish();

            Core.Instance.OrdersHistoryAdded -= this.CoreOnOrdersHistoryAdded;

            // Clear symbols
            if (this.symbol is not null)
            {
                lock (locker)
                {
                    workingStrategiesSymbols.Remove(this.symbol.Id);

                    if (this.symbol.TryGetTradingSymbolId(out var tradingSymbolId))
                    {
                        workingStrategiesSymbols.Remove(tradingSymbolId);
                    }
                }
            }

            // Disposes whichever workers are active now.
            foreach (var worker in this.ActiveWorkers)
            {
                worker.Dispose();
            }
        }

        private void CoreOnOrdersHistoryAdded(OrderHistory orderHistory)
        {
            try
            {
                switch (orderHistory.Status)
                {
                    case OrderStatus.Refused:
                    case OrderStatus.Cancelled:
                        {
                            // Other orders are ignored, and so is an initial order that filled
                            // partly before ending, leaving finishing to the other paths.
                            if (!this.IsOurInitialOrder(orderHistory) || orderHistory.FilledQuantity > 0)
                            {
                                return;
                            }

                            if (orderHistory.Status is OrderStatus.Refused or OrderStatus.Cancelled)
                            {
                                if (orderHistory.Status == OrderStatus.Refused)
                                {
                                    this.Log("Order refused", StrategyLoggingLevel.Error);
                                }

                                this.Finish();
                            }

                            break;
                        }
                }
            }
            catch (Exception ex)
            {
                // Exceptions are logged here instead of escaping into the Core event that raised
                // this handler.
                this.Log(ex.GetFullMessageRecursive(), StrategyLoggingLevel.Error);
            }
        }

        private void Finish() => this.finishEvent?.Set();

        private bool IsOurInitialOrder(IOrder order)
        {
            // The id is known only after PlaceOrder returns; history that arrives earlier is
            // matched by the order's attributes instead.
            if (!string.IsNullOrEmpty(this.initialOrderId))
            {
                return this.initialOrderId == order.Id;
            }
            else
            {
                // The quantity check is effectively exact equality: 1.0 matches 1.0, while 1.0
                // against 0.5 fails because their difference is not below double.Epsilon.
                return this.symbol.IsSameAs(order.Symbol)
                    && this.account.Equals(order.Account)
                    && this.orderTypeId == order.OrderTypeId
                    && this.side == order.Side
                    && Math.Abs(this.quantity - order.TotalQuantity) < double.Epsilon;
            }
        }
    }
}
