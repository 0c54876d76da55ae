/*
 * Places the main order, then keeps the calling thread blocked until processing ends, while core
 * event handlers track fills, remaining order quantity and the related position. Trades set the
 * basis price from the weighted average of same-side fills, or the position's open price sets it
 * in WholePosition mode. Quotes update the market price only after a basis exists, and derived
 * classes react through the price and fill hooks. EndProcessing removes every subscription and
 * releases the waiting Process call; it is reached from cancellation, refusal, position reversal
 * or closing, a finished cycle with no remaining quantity, or Dispose.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using LocalBracketsPlacingStrategy.Extensions;
using LocalBracketsPlacingStrategy.Models;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.LocalOrders;
using TradingPlatform.BusinessLayer.Utils;

namespace LocalBracketsPlacingStrategy.Processors
{
    internal abstract class LocalBracketsProcessor : IDisposable
    {
        /// <summary>
        /// Id of the main order, empty until PlaceOrder succeeds; after that, history events are
        /// matched by this id alone.
        /// </summary>
        private string orderId;
        /// <summary>
        /// Unfilled main order quantity. Process and order quantity increases raise it, and
        /// same-side trades lower it. At zero, CheckContinueOrEndProcessing ends processing.
        /// </summary>
        private double remainingQuantity;
        /// <summary>
        /// Fills of the current bracket cycle, cleared when a cycle finishes with quantity
        /// remaining; also the lock object for that check.
        /// </summary>
        private readonly List<FillInfo> fills;

        private OrderHistory prevOrderHistory;
        private protected Position CurrentPosition;
        private Side? previousPositionSide;

        private double marketPrice;
        /// <summary>
        /// Keeps Process blocked in BeginProcessing until EndProcessing sets it.
        /// </summary>
        private readonly System.Threading.ManualResetEvent processEvent;
        private protected readonly LocalBracketsContext Context;

        private protected Symbol Symbol => Context?.InitialParameters?.Symbol;
        /// <summary>
        /// Same-side fills add and opposite-side fills subtract, and the absolute value is
        /// returned. Example: for a buy strategy, buy 5 then sell 2 gives 3.
        /// </summary>
        private protected double FilledQuantity
        {
            get
            {
                double filledQuantity = 0d;

                foreach (var fill in fills)
                {
                    if (fill.Side == Context.InitialParameters.Side)
                        filledQuantity += fill.Quantity;
                    else
                        filledQuantity -= fill.Quantity;
                }

                return Math.Abs(filledQuantity);
            }
        }

        private protected double MarketPrice
        {
            get => marketPrice;
            // The hook fires only when the price changes, so identical quotes do not re-evaluate
            // brackets.
            private set
            {
                if (marketPrice == value)
                    return;

                marketPrice = value;
                OnMarketPriceUpdated();
            }
        }

        /// <summary>
        /// NaN until the first basis is known; SymbolOnNewQuote ignores quotes while it is NaN.
        /// </summary>
        private protected virtual double BasisPrice { get; set; } = double.NaN;

        protected LocalBracketsProcessor(LocalBracketsContext context)
        {
            Context = context;
            processEvent = new System.Threading.ManualResetEvent(initialState: false);
            fills = new List<FillInfo>();

            // Subscribing before the order is placed lets history that arrives before orderId is
            // stored still be matched by symbol, account and side.
            Core.Instance.OrdersHistoryAdded += CoreOnOrdersHistoryAdded;
            Core.Instance.TradeAdded += CoreOnTradeAdded;

            Core.Instance.PositionAdded += CoreOnPositionAdded;
            Core.Instance.PositionRemoved += CoreOnPositionRemoved;

            Core.Instance.LocalOrders.Updated += LocalOrdersOnUpdated;
        }

        /// <summary>
        /// On success this blocks the caller inside BeginProcessing until EndProcessing runs. On a
        /// failed placement it ends processing and returns without blocking.
        /// </summary>
        public void Process(PlaceOrderRequestParameters requestParameters)
        {
            var operationResult = Core.Instance.PlaceOrder(requestParameters);
            if (operationResult.Status != TradingOperationResultStatus.Success)
            {
                Context.Logger.LogError("Place order error: " + operationResult.Message);
                EndProcessing();
                return;
            }

            orderId = operationResult.OrderId;
            remainingQuantity += requestParameters.Quantity;
            Context.Logger.LogTrading($"Remaining quantity = {remainingQuantity}");

            // Quotes are subscribed only after a successful placement.
            SubscribeQuotes();

            Context.Logger.LogTrading($"Order placed. Id = {orderId}, symbol = {Symbol}, quantity = {Symbol.FormatQuantity(requestParameters.Quantity)}");
            BeginProcessing();
        }

        public virtual void Dispose() => EndProcessing();

        private protected virtual void BeginProcessing()
        {
            processEvent.WaitOne();
        }

        /// <summary>
        /// Detaches every handler added in the constructor and the quote handler, then releases
        /// Process. Derived overrides cancel their brackets before calling this.
        /// </summary>
        private protected virtual void EndProcessing()
        {
            UnsubscribeQuotes();

            Core.Instance.OrdersHistoryAdded -= CoreOnOrdersHistoryAdded;
            Core.Instance.TradeAdded -= CoreOnTradeAdded;

            Core.Instance.PositionAdded -= CoreOnPositionAdded;
            Core.Instance.PositionRemoved -= CoreOnPositionRemoved;

            Core.Instance.LocalOrders.Updated -= LocalOrdersOnUpdated;

            processEvent.Set();
        }

        private void CoreOnOrdersHistoryAdded(OrderHistory orderHistory)
        {
            // Before the id is known, any history for the same symbol, account and side is
            // accepted; afterwards only history for the placed order counts.
            if (string.IsNullOrEmpty(orderId))
            {
                if (!IsOurTradingObject((IOrder)orderHistory))
                    return;
            }
            else if (orderId != orderHistory.Id)
                return;

            Context.Logger.LogTrading($"Order was {orderHistory.Status}.");

            if (prevOrderHistory != null)
            {
                // A change in the order's total quantity shifts the remaining quantity by the
                // difference, clamped at zero. Example: remaining 4, order resized from 10 to 8,
                // gives 2.
                var quantityDiff = orderHistory.TotalQuantity - prevOrderHistory.TotalQuantity;
                if (quantityDiff != 0d)
                {
                    remainingQuantity = Math.Max(0d, remainingQuantity + quantityDiff);
                    Context.Logger.LogTrading($"Remaining quantity = {remainingQuantity}");
                }
            }

            prevOrderHistory = orderHistory;

            // Cancellation or refusal ends the strategy, and only cancellation shows a warning
            // ticket.
            if (orderHistory.Status is OrderStatus.Cancelled or OrderStatus.Refused)
            {
                if (orderHistory.Status == OrderStatus.Cancelled)
                {
                    Core.Instance.PushDealTicket(
                        "Strategy was stopped",
                        "The local SL/TP strategy was stopped because main order has been cancelled.",
                        DealTicketType.Warning);
                }

                EndProcessing();
            }
        }

        private void CoreOnTradeAdded(Trade trade)
        {
            if (!IsOurTradingObject(trade))
                return;

            if (trade.Quantity > 0)
            {
                // In Initial mode, fills beyond the initial order quantity are ignored, so
                // brackets never grow past it.
                if (Context.CloseQuantityMode == LocalBracketsCloseQuantity.Initial && FilledQuantity >= Context.InitialParameters.Quantity)
                    return;

                fills.Add(new FillInfo(trade.Price, trade.Quantity, trade.Side));

                if (trade.Side == Context.InitialParameters.Side)
                {
                    remainingQuantity -= trade.Quantity;
                    Context.Logger.LogTrading("New trade. Remaining quantity = " + Symbol.FormatQuantity(remainingQuantity));

                    // The weighted average of same-side fills is used when no position is tracked
                    // or in Initial mode; otherwise WholePosition mode takes the position's open
                    // price in CoreOnPositionAdded.
                    if (CurrentPosition == null || Context.CloseQuantityMode == LocalBracketsCloseQuantity.Initial)
                    {
                        BasisPrice = CoreMath.GetWeightedAverage(
                            fills
                                .Where(f => f.Side == Context.InitialParameters.Side)
                                .Select(f => (f.Price, f.Quantity)),
                            Symbol);
                    }
                }

                OnFilledQuantityUpdated();
            }
        }

        private void CoreOnPositionAdded(Position position)
        {
            if (!IsOurTradingObject(position))
                return;

            if (CurrentPosition == null)
            {
                // A new position is tracked only after the main order has produced history.
                if (prevOrderHistory == null)
                    return;

                Context.Logger.LogTrading("Position opened.");
            }

            // If the tracked side differs from the new one, the position was reversed and the
            // strategy stops.
            if (previousPositionSide != null && previousPositionSide != position.Side)
            {
                CurrentPosition = null;
                Context.Logger.LogTrading("Position reversed");
                EndProcessing();

                Core.Instance.PushDealTicket(
                    "Strategy was stopped",
                    "The local SL/TP strategy was stopped because the related position was reversed.",
                    DealTicketType.Warning);
            }

            previousPositionSide = position.Side;
            CurrentPosition = position;

            if (Context.CloseQuantityMode == LocalBracketsCloseQuantity.WholePosition)
                BasisPrice = CurrentPosition.OpenPrice;
        }

        private void CoreOnPositionRemoved(Position position)
        {
            if (!IsOurTradingObject(position))
                return;

            CurrentPosition = null;
            Context.Logger.LogTrading("Position closed");

            // A closed position ends the strategy only when no order quantity remains; otherwise
            // fills are cleared for the next cycle and no ticket is shown.
            if (CheckContinueOrEndProcessing())
            {
                Core.Instance.PushDealTicket(
                    "Strategy was stopped",
                    "The local SL/TP strategy was stopped because the related position was closed.",
                    DealTicketType.Warning);
            }
        }

        private void LocalOrdersOnUpdated(object sender, LocalOrderEventArgs e)
        {
            if (e.Lifecycle == EntityLifecycle.Remove)
                OnLocalOrderRemoved(e.LocalOrder);
        }

        private void SymbolOnNewQuote(Symbol symbol, Quote quote)
        {
            if (double.IsNaN(BasisPrice))
                return;

            // Buy strategies watch the bid and sell strategies the ask, the price at which the
            // closing side would trade.
            MarketPrice = Context.InitialParameters.Side == Side.Buy ? Symbol.Bid : Symbol.Ask;
        }

        private protected bool CheckContinueOrEndProcessing()
        {
            // Returns true when processing ended. The lock on fills serializes calls to this
            // method. Clearing fills makes the next fill start a new bracket set in derived
            // classes.
            lock (fills)
            {
                if (remainingQuantity <= 0d)
                {
                    EndProcessing();
                    return true;
                }
                else
                {
                    fills.Clear();
                    Context.Logger.LogTrading("Remaining quantity = " + Symbol.FormatQuantity(remainingQuantity));
                    return false;
                }
            }
        }

        private bool IsOurTradingObject(ITradingObject tradingObject)
        {
            return Context.InitialParameters.Symbol.IsSameAs(tradingObject.Symbol) &&
                ReferenceEquals(tradingObject.Account, Context.InitialParameters.Account);
        }

        private bool IsOurTradingObject(IOrder order)
        {
            return Context.InitialParameters.Symbol.IsSameAs(order.Symbol) &&
                ReferenceEquals(order.Account, Context.InitialParameters.Account) &&
                order.Side == Context.InitialParameters.Side;
        }

        private bool IsOurTradingObject(Position position)
        {
            if (!IsOurTradingObject((ITradingObject)position))
                return false;

            // Default netting defers to the account setting. Under OmniMulti either position side
            // counts; otherwise the side must match the strategy side.
            var nettingType = position.Symbol.NettingType;
            if (nettingType == NettingType.Default)
                nettingType = position.Account.NettingType;

            if (nettingType == NettingType.OmniMulti)
                return true;
            else
                return position.Side == Context.InitialParameters.Side;
        }

        /// <summary>
        /// The base does nothing; derived classes drop brackets whose local order was removed.
        /// </summary>
        private protected virtual void OnLocalOrderRemoved(LocalOrder localOrder)
        { }

        private void SubscribeQuotes()
        {
            if (Symbol == null)
                return;

            Symbol.NewQuote += SymbolOnNewQuote;
        }

        private void UnsubscribeQuotes()
        {
            if (Symbol == null)
                return;

            Symbol.NewQuote -= SymbolOnNewQuote;
        }

        /// <summary>
        /// Called on every market price change once a basis exists; derived classes try to execute
        /// their brackets here.
        /// </summary>
        private protected abstract void OnMarketPriceUpdated();
        private protected abstract void OnFilledQuantityUpdated();

        private record FillInfo(double Price, double Quantity, Side Side);
    }
}
