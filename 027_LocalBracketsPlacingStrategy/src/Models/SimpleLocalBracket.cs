/*
 * A bracket that can optionally trail; without trailing it behaves like the base bracket. When
 * trailing, its local order is a trailing stop whose offset equals Value. On each market price
 * that does not trigger it, the bracket pulls CalculatedPrice toward the market so the distance
 * stays at most Value ticks. Edits to the trail offset on the local order replace Value and
 * recompute the price from the basis.
 */
using System;

using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.LocalOrders;


namespace LocalBracketsPlacingStrategy.Models
{
    internal class SimpleLocalBracket : LocalBracket
    {
        public const string STOP_LOSS = "stopLoss";
        public const string TAKE_PROFIT = "takeProfit";

        private readonly bool isTrailing;


        public SimpleLocalBracket(LocalBracketsContext context, SimpleLocalBracketSettings settings, double quantity, double basisPrice)
            : base(context, settings.Type, settings.Value, quantity, basisPrice)
        {
            isTrailing = settings.IsTrailing;
        }


        protected override LocalOrder CreateLocalOrder()
        {
            var localOrder = base.CreateLocalOrder();

            // The base creates trailing stop orders without a price, so the trigger and offset are
            // set here.
            if (isTrailing)
            {
                localOrder.TriggerPrice = CalculatedPrice;
                localOrder.TrailOffset = Value;
            }

            return localOrder;
        }

        protected override OrderType GetOrderType()
        {
            return isTrailing ? new TrailingStopOrderType(new[] { default(TimeInForce) }) : base.GetOrderType();
        }


        /// <summary>
        /// The trailing step runs only when the base did not execute, and it always returns false,
        /// so the tier keeps the bracket.
        /// </summary>
        public override bool TryExecute(double marketPrice)
        {
            if (base.TryExecute(marketPrice))
                return true;

            if (!isTrailing || double.IsNaN(CalculatedPrice) || LocalOrder == null)
                return false;
            
            // Example: with Value 10 and the market 15 ticks from the price, the difference is 5
            // and the price moves 5 ticks; at 10 ticks or fewer nothing changes.
            var ticksDifference = Math.Abs(Context.InitialParameters.Symbol.CalculateTicks(marketPrice, CalculatedPrice)) - Value;
            if (ticksDifference <= 0)
                return false;

            // +1 raises the price (Buy stop loss, Sell take profit) and -1 lowers it; any other
            // combination gives 0 and no move.
            var direction =
                Context.InitialParameters.Side == Side.Buy && Type == CloseOrderType.StopLoss ? 1 :
                Context.InitialParameters.Side == Side.Buy && Type == CloseOrderType.TakeProfit ? -1 :
                Context.InitialParameters.Side == Side.Sell && Type == CloseOrderType.StopLoss ? -1 :
                Context.InitialParameters.Side == Side.Sell && Type == CloseOrderType.TakeProfit ? 1 : 0;

            CalculatedPrice = Context.InitialParameters.Symbol.CalculatePrice(CalculatedPrice, direction * ticksDifference);
            
            return false;
        }

        protected override void LocalOrderOnUpdated(IOrder order)
        {
            if (isTrailing)
            {
                // Only a changed trail offset is taken in. Other edits to a trailing order are
                // ignored, and wasModifiedManually stays unset, so BasisPrice keeps driving the
                // price.
                if (Value != order.TrailOffset)
                {
                    Value = order.TrailOffset;

                    CalculatedPrice = CalculatePrice();

                    LogOnModified();
                }
            }
            else
                base.LocalOrderOnUpdated(order);
        }


        public override string ToString()
        {
            return $"{(Type == CloseOrderType.StopLoss ? "SL" : "TP")} {(isTrailing ? "trailing " : string.Empty)}- {this.FormatValue()}";
        }
    }
}
