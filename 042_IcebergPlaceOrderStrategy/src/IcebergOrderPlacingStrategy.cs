/*
 * Splits one order into a chain of smaller child orders and places each one only after the
 * previous one has fully filled. OnPlaceOrder runs the loop on the calling thread and blocks on
 * taskSource. The OrdersHistoryAdded handler completes that task when the tracked order fills, and
 * faults it when the order is rejected or cancelled. The loop and the handler share currentOrderId
 * and taskSource, and the handler is subscribed only while OnPlaceOrder runs. OnCancel signals the
 * token, which ends the wait, and whatever quantity is left after the loop goes out as one final
 * order that is not waited on.
 */
using System;
using System.ComponentModel.DataAnnotations;
using System.Threading;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Modules;

namespace IcebergPlaceOrderStrategy
{
    public class IcebergOrderPlacingStrategy : OrderPlacingStrategy
    {
        /// <summary>
        /// One generator is shared by every instance and is used to vary the size of each child
        /// order.
        /// </summary>
        private static readonly Random random;

        #region Input parameters

        /// <summary>
        /// Base size of each child order. OnPlaceOrder checks that it is at least the symbol's
        /// MinLot and no more than the order quantity.
        /// </summary>
        [InputParameter("Display quantity", 0, 1, int.MaxValue, 1, 0)]
        public int DisplayQty;

        /// <summary>
        /// Zero turns off randomization, so every child order is exactly DisplayQty.
        /// </summary>
        [InputParameter("Display quantity variance (%)", 1, 0, 100, 1, 0)]
        public int VariancePercent;

        #endregion Input parameters

        /// <summary>
        /// Created anew on each OnPlaceOrder call so that OnCancel can interrupt the pending fill
        /// wait.
        /// </summary>
        private CancellationTokenSource cts;
        /// <summary>
        /// Id of the child order being waited on. While it is null, the handler falls back to
        /// matching by symbol, account and side.
        /// </summary>
        private string currentOrderId;

        /// <summary>
        /// Replaced before each child placement. While it is null, the handler ignores all history
        /// events.
        /// </summary>
        protected TaskCompletionSource<bool> taskSource;

        static IcebergOrderPlacingStrategy()
        {
            random = new Random();
        }

        public IcebergOrderPlacingStrategy()
            : base()
        {
            this.Name = "Iceberg";
            this.DisplayQty = 1;
        }

        protected override void OnPlaceOrder(PlaceOrderRequestParameters placeOrderRequest)
        {
            this.cts = new CancellationTokenSource();
            CancellationToken token = this.cts.Token;

            #region Requirements 

            if (placeOrderRequest.Symbol is null || placeOrderRequest.Symbol.State == BusinessObjectState.Fake)
                throw new ArgumentException("No symbol");

            // Waiting for fills depends on PlaceOrder returning an order id that history events
            // can be matched against.
            if (Core.Instance.RulesManager.IsAllowed("PLACE_ORDER_TRADING_OPERATION_HAS_ORDER_ID", placeOrderRequest.Symbol).Status == TradingOperationStatus.NotAllowed)
                throw new ArgumentException("Connection have not possibility to link place order requests with orders fills");
            #endregion Requirements

            #region Check input parameters

            if (DisplayQty < placeOrderRequest.Symbol.MinLot)
                throw new ArgumentException("DisplayQty is less than min lot");

            if (DisplayQty > placeOrderRequest.Quantity)
                throw new ArgumentException("DisplayQty is greater than order quantity");
            #endregion Check input parameters

            try
            {
                // Subscribed before the first placement so that a fill reported during PlaceOrder
                // is not missed; the finally block unsubscribes on every exit, including
                // exceptions and the early return on cancellation.
                Core.Instance.OrdersHistoryAdded += this.Instance_OrdersHistoryAdded;

                // Number of waited-on child orders. Example: 10 at DisplayQty 3 gives 3 loops (3,
                // 3, 3), then a final order of 1. For 9 at DisplayQty 3, the exact division drops
                // the count to 2, and the final order carries the last 3.
                int iterations = (int)(placeOrderRequest.Quantity / this.DisplayQty);
                if (placeOrderRequest.Quantity % this.DisplayQty == 0)
                    iterations--;

                double total = 0d;
                for (int i = 0; i < iterations; i++)
                {
                    if (token.IsCancellationRequested)
                        return;
                    // With variance, child orders larger than DisplayQty can use up the quantity
                    // before the loop count runs out.
                    if (total >= placeOrderRequest.Quantity)
                        break;
                    // Cleared so that events arriving while PlaceOrder is in progress are matched
                    // by IsOurOrderHistory.
                    this.currentOrderId = null;
                    PlaceOrderRequestParameters orderRequest = placeOrderRequest.Clone() as PlaceOrderRequestParameters;
                    // The range is DisplayQty ± VariancePercent, using integer division, and Next
                    // excludes the upper bound. Example: 100 at 20% draws from 80 to 119. The
                    // drawn size is capped at the quantity still unplaced, and the loop stops
                    // once total reaches the order quantity.
                    var quantity = this.VariancePercent == 0 ? this.DisplayQty : random.Next(this.DisplayQty * (100 - this.VariancePercent) / 100, this.DisplayQty * (100 + this.VariancePercent) / 100);
                    orderRequest.Quantity = Math.Min(quantity, placeOrderRequest.Quantity - total);
                    orderRequest.SendingSource = this.Name;
                    total += orderRequest.Quantity;
                    this.Log("Place order: " + orderRequest.Message, StrategyLoggingLevel.Trading);
                    // Created before PlaceOrder, so a fill raised during the call completes this
                    // child's task rather than the previous one.
                    this.taskSource = new TaskCompletionSource<bool>();
                    TradingOperationResult result = Core.Instance.PlaceOrder(orderRequest);
                    if (result.Status == TradingOperationResultStatus.Failure)
                        throw new Exception(result.Message);
                    this.currentOrderId = result.OrderId;
                    if (string.IsNullOrEmpty(this.currentOrderId))
                        throw new Exception("Connection have not possibility to link place order requests with orders fills");
                    // A child order that brings total up to the full quantity is not waited on.
                    if (total < placeOrderRequest.Quantity)
                    {
                        this.Log("Wait order fill...", StrategyLoggingLevel.Trading);
                        // Throws OperationCanceledException on cancellation, or an
                        // AggregateException if the handler faulted the task, and either one stops
                        // the strategy.
                        this.taskSource.Task.Wait(token);
                    }
                }
                // Sends the remainder in one order without waiting for it to fill and without
                // checking its order id.
                if (total < placeOrderRequest.Quantity)
                {
                    PlaceOrderRequestParameters orderRequest = placeOrderRequest.Clone() as PlaceOrderRequestParameters;
                    orderRequest.Quantity = placeOrderRequest.Quantity - total;
                    orderRequest.SendingSource = this.Name;
                    this.Log("Place order: " + orderRequest.Message, StrategyLoggingLevel.Trading);
                    TradingOperationResult result = Core.Instance.PlaceOrder(orderRequest);
                    if (result.Status == TradingOperationResultStatus.Failure)
                        throw new Exception(result.Message);
                }
            }
            finally
            {
                Core.Instance.OrdersHistoryAdded -= this.Instance_OrdersHistoryAdded;
            }
        }

        protected override void OnCancel()
        {
            // The null check covers a cancel that arrives before any OnPlaceOrder call.
            this.cts?.Cancel();
        }

        private void Instance_OrdersHistoryAdded(OrderHistory orderHistory)
        {
            #region Checks
            if (this.taskSource is null)//Is strategy started or no active pending request
                return;

            if (orderHistory.ConnectionId != this.LastPlaceRequest.ConnectionId)
                return;

            //If order status is unavailable with base checks try to execute additional check
            if (string.IsNullOrEmpty(this.currentOrderId))
            {
                if (!IsOurOrderHistory(orderHistory))
                    return;
            }
            else
            {
                // Once an id is known, only history for that exact order counts.
                if (this.currentOrderId != orderHistory.Id)
                    return;
            }
            #endregion Checks

            switch (orderHistory.Status)
            {
                #region Filled
                case OrderStatus.Filled:
                    {
                        // A Filled status that still has quantity remaining keeps the loop
                        // waiting. TrySetResult tolerates repeated fill events.
                        if (orderHistory.RemainingQuantity == 0)
                            this.taskSource.TrySetResult(true);
                        else
                            return;
                        break;
                    }
                #endregion Filled

                #region Rejected
                case OrderStatus.Rejected:
                    {
                        // Faulting the task makes the pending Wait throw, which ends the whole
                        // placement.
                        this.taskSource.SetException(new Exception("Current order was rejected"));
                        break;
                    }
                #endregion Rejected

                #region Cancelled
                case OrderStatus.Cancelled:
                    {
                        this.taskSource.SetException(new Exception("Current order was cancelled"));
                        break;
                    }
                #endregion Cancelled

                // Any other status leaves the task pending.
                default:
                    {
                        return;
                    }
            }
        }

        /// <summary>
        /// Any order with the same symbol, account and side as the last request matches, whatever
        /// its id.
        /// </summary>
        private bool IsOurOrderHistory(OrderHistory order)
        {
            return
                this.LastPlaceRequest.Symbol.IsSameAs(order.Symbol) &&
                order.Account.Equals(this.LastPlaceRequest.Account) &&
                order.Side == this.LastPlaceRequest.Side;
        }
    }
}
