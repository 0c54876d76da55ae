/*
 * Describes a trading-stop change for one symbol. Each of the three factory methods fills one
 * group, stop loss, take profit or trailing stop, and leaves the other groups null. The price,
 * quantity and position setters are private, so only this class sets them, while the trigger types
 * and TpSlMode can be set afterwards.
 */
using BybitV5API.API.Models;

namespace BybitV5API.API.Requests
{
    public class BybitPlaceTradingStopRequest
    {
        public BybitSymbol Symbol { get; }

        public double? StopLossPrice { get; private set; }

        public double? StopLossQty { get; private set; }

        public double? TakeProfitPrice { get; private set; }

        public double? TakeProfitQty { get; private set; }

        public BybitPositionIdx? PositionIdx { get; private set; }

        public double? TrailingStop { get; private set; }

        public double? ActivePrice { get; private set; }

        public BybitTpSlTriggerType? StopLossTriggerPrice { get; set; }
        public BybitTpSlTriggerType? TakeProfitTriggerPrice { get; set; }

        public BybitTpSlMode? TpSlMode { get; set; }

        public BybitPlaceTradingStopRequest(BybitSymbol symbol)
        {
            Symbol = symbol;
        }

        /// <summary>
        /// The price is required, while qty and positionIdx may be null and then stay unset in the
        /// request.
        /// </summary>
        public static BybitPlaceTradingStopRequest CreateStopLossRequest(
            BybitSymbol symbol, double price, double? qty, BybitPositionIdx? positionIdx)
        {
            return new BybitPlaceTradingStopRequest(symbol)
            {
                StopLossPrice = price, StopLossQty = qty, PositionIdx = positionIdx
            };
        }

        public static BybitPlaceTradingStopRequest CreateTakeProfitRequest(BybitSymbol symbol, double price, double? qty, BybitPositionIdx? positionIdx)
        {
            return new BybitPlaceTradingStopRequest(symbol)
            {
                TakeProfitPrice = price, TakeProfitQty = qty, PositionIdx = positionIdx
            };
        }

        /// <summary>
        /// Fills only TrailingStop, ActivePrice and PositionIdx; a null activePrice leaves the
        /// activation price unset.
        /// </summary>
        public static BybitPlaceTradingStopRequest CreateTradingStopRequest(
            BybitSymbol symbol, double trailingStop, double? activePrice, BybitPositionIdx? positionIdx)
        {
            return new BybitPlaceTradingStopRequest(symbol)
            {
                TrailingStop = trailingStop, ActivePrice = activePrice, PositionIdx = positionIdx
            };
        }
    }
}
