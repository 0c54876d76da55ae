/*
 * Holds connection settings and the state of each symbol's subscription. The settings are fixed at
 * construction and are only read afterwards. A subscription object pairs a symbol with the list of
 * feed types requested for it. It also remembers the last best ask and best bid, so
 * UpdateBestPrices can tell callers whether a new order book snapshot changed the top of the book.
 */
using System.Collections.Generic;
using System.Linq;

using HyperliquidVendor.API;

namespace HyperliquidVendor
{
    internal class HyperliquidConnectionSettings
    {
        public string User { get; private set; }
        public string SecretKey { get; private set; }
        public string RestEndpoint { get; private set; }
        public string WSEndpoint { get; private set; }
        public bool FastOrderBook { get; private set; }

        public HyperliquidConnectionSettings(string user, string secretKey, string rest, string ws, bool fast)
        {
            RestEndpoint = rest;
            WSEndpoint = ws;

            FastOrderBook = fast;

            User = user;
            SecretKey = secretKey;
        }

        /// <summary>
        /// This constructor takes no credentials, so User and SecretKey stay null.
        /// </summary>
        public HyperliquidConnectionSettings(string rest, string ws, bool fast)
        {
            RestEndpoint = rest;
            WSEndpoint = ws;

            FastOrderBook = fast;
        }
    }

    internal class HyperliquidSymbolSubscription
    {
        public readonly HyperliquidSymbol Symbol;
        /// <summary>
        /// The list is created empty and exposed through a readonly reference, so callers add and
        /// remove types on this one shared list.
        /// </summary>
        public readonly List<HyperliquidSubscriptionType> SubscriptionTypes;

        private HyperliquidPriceLevel bestAsk;
        private HyperliquidPriceLevel bestBid;
        public HyperliquidPriceLevel BestAsk { get => bestAsk; private set => bestAsk = value; }
        public HyperliquidPriceLevel BestBid { get => bestBid; private set => bestBid = value; }

        public HyperliquidSymbolSubscription(HyperliquidSymbol symbol)
        {
            Symbol = symbol;
            SubscriptionTypes = new List<HyperliquidSubscriptionType>();
        }


        /// <summary>
        /// The best ask is the lowest ask price and the best bid is the highest bid price. For
        /// example, asks at 101.0 and 100.8 give a best ask of 100.8. If the stored best ask
        /// already has price 100.8 and the same size, it is kept and that side counts as unchanged.
        /// The method returns true when either side was replaced.
        /// </summary>
        public bool UpdateBestPrices(HyperliquidOrderBook orderBook)
        {
            bool changed = false;

            HyperliquidPriceLevel newBestAsk = orderBook.Asks.MinBy(level => level.Price);
            HyperliquidPriceLevel newBestBid = orderBook.Bids.MaxBy(level => level.Price);

            // MinBy and MaxBy return null for an empty side, so an empty ask or bid list keeps the
            // previous best level instead of clearing it.
            if (newBestAsk != null)
            {
                if (BestAsk == null || BestAsk.Price != newBestAsk.Price || BestAsk.Size != newBestAsk.Size)
                {
                    BestAsk = newBestAsk.Clone();

                    changed = true;
                }
            }

            if (newBestBid != null)
            {
                if (BestBid == null || BestBid.Price != newBestBid.Price || BestBid.Size != newBestBid.Size)
                {
                    BestBid = newBestBid.Clone();

                    changed = true;
                }
            }

            return changed;
        }
    }
}
