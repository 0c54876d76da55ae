/*
 * Adds nothing to OrderBookEvent and passes all seventeen constructor arguments straight to the
 * base. LMAXFixClient builds one from each full-refresh snapshot, setting only the instrument ID,
 * the bid and ask lists and a tick timestamp.
 */
using System.Collections.Generic;
using Com.Lmax.Api.OrderBook;

namespace Com.Lmax.Api
{
    public class Level2OrderBookEvent : OrderBookEvent
    {
        /// <summary>
        /// Arguments follow the base constructor's order, so each has-flag comes just before the
        /// value it qualifies. The close price's timestamp follows the close price.
        /// </summary>
        public Level2OrderBookEvent(
            long instrumentId,
            bool hasValuationBidPrice,
            bool hasValuationAskPrice,
            decimal valuationBidPrice,
            decimal valuationAskPrice,
            List<PricePoint> bidPrices,
            List<PricePoint> askPrices,
            bool hasMarketClosePrice,
            decimal mktClosePrice,
            long mktClosePriceTimestamp,
            bool hasLastTradedPrice,
            decimal lastTradedPrice,
            bool hasDailyHighestTradedPrice,
            decimal dailyHighestTradedPrice,
            bool hasDailyLowestTradedPrice,
            decimal dailyLowestTradedPrice,
            long timestamp
        )
            : base(
                  instrumentId,
                  hasValuationBidPrice,
                  hasValuationAskPrice,
                  valuationBidPrice,
                  valuationAskPrice,
                  bidPrices,
                  askPrices,
                  hasMarketClosePrice,
                  mktClosePrice,
                  mktClosePriceTimestamp,
                  hasLastTradedPrice,
                  lastTradedPrice,
                  hasDailyHighestTradedPrice,
                  dailyHighestTradedPrice,
                  hasDailyLowestTradedPrice,
                  dailyLowestTradedPrice,
                  timestamp
                  )
        {

        }
    }
}
