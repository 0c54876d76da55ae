/*
 * Plain data holders: a pair of nullable prices, each with an entry slot, and an order book event
 * kept with two flags for its first and second sides.
 */
namespace 낗 {
    internal class PricePair {
        public decimal? FirstPrice;
        public decimal? SecondPrice;
        public PricePairEntry FirstEntry;
        public PricePairEntry SecondEntry;
        /// <summary>
        /// Only the prices are set here; both entries stay null until assigned.
        /// </summary>
        public PricePair(decimal? firstPrice, decimal? secondPrice) {
            FirstPrice = firstPrice;
            SecondPrice = secondPrice;
        }
    }

    internal sealed class OrderBookEventState {
        internal bool IsFirstSet;
        internal bool IsSecondSet;
        internal Com.Lmax.Api.OrderBook.OrderBookEvent Event;
        public OrderBookEventState() {
        }
    }
}
