/*
 * Tracks the best bid and best ask from snapshots and depth diffs, and builds a ticker when a diff
 * may have moved either of them. Each side is a price-to-quantity map sorted by ascending price,
 * so the best bid is its last entry and the best ask its first. Load seeds both sides from a
 * snapshot. Update asks each side whether the diff may touch its best price and lets the side
 * apply the diff, then builds the ticker from the updated sides.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

using BinanceAPI.Models.MarketData;

namespace BinanceVendor.Business
{
    internal class BinanceTopOfBookTracker
    {
        private readonly BookSide bids;
        private readonly BookSide asks;

        public BinanceTopOfBookTracker()
        {
            bids = new BookSide(
                QuotePriceType.Bid);

            asks = new BookSide(
                QuotePriceType.Ask);
        }

        #region BinanceTopOfBookTracker.cc

        public void Load(BinanceOrderBook orderBook)
        {
            bids.Load(orderBook?.Bids);
            asks.Load(orderBook?.Asks);
        }

        public BinanceOrderBookTicker Update(BinanceDiffDepth diff)
        {
            var updated = false;

            // Skip if diff is null
            if (diff is null)
                return null;

            // Skip if no price changes
            if (!(updated | bids.Update(diff.Bids) | asks.Update(diff.Asks)))
                return null;

            return CreateTicker(diff.Symbol);
        }

        #endregion

        #region BinanceTopOfBookTracker.c

        /// <summary>
        /// An empty side yields the default pair, so the ticker carries zero for that side's price
        /// and quantity.
        /// </summary>
        private BinanceOrderBookTicker CreateTicker(string symbol)
        {
            // Best bid
            var bestBid = bids.LastOrDefault();

            // Best ask
            var bestAsk = asks.FirstOrDefault();

            var quote = new BinanceOrderBookTicker
            {
                Symbol = symbol,
                BidPrice = bestBid.Key,
                BidQuantity = bestBid.Value,
                AskPrice = bestAsk.Key,
                AskQuantity = bestAsk.Value
            };

            return quote;
        }

        #endregion

        private class BookSide
            : SortedDictionary<decimal, decimal>
        {
            private readonly QuotePriceType side;

            public BookSide(QuotePriceType side)
            {
                this.side = side;
            }

            #region BinanceTopOfBookTracker.BookSide.cc

            public void Load(IDictionary<decimal, decimal> levels)
            {
                // A missing or empty side clears all held levels; otherwise each incoming level
                // overwrites any held at the same price.
                if (levels is null || !levels.Any())
                {
                    Clear();
                    return;
                }

                foreach (var level in levels)
                {
                    this[level.Key] = level.Value;
                }
            }

            /// <summary>
            /// Returns whether any level of the diff may change this side's best price,
            /// judged against the book before the diff is applied.
            /// </summary>
            public bool Update(IDictionary<decimal, decimal> levels)
            {
                if (levels is null || !levels.Any())
                    return false;

                try
                {
                    // With no held levels, any update can set the best price, so this returns
                    // true; the finally block still stores the levels.
                    if (!this.Any())
                        return levels.Any();

                    // Best bid or ask
                    var best = side == QuotePriceType.Bid
                        ? this.Last() : this.First();

                    var bestPrice = best.Key;
                    var bestQuantity = best.Value;

                    // Every level of the update
                    foreach (var level in levels)
                    {
                        var price = level.Key;
                        var quantity = level.Value;

                        // Each level is checked; any level that may move the best is reported.
                        if (bestPrice == price)
                        {
                            // Example: with a best bid of 100@5, an update of 100@5 moves on to
                            // the next level, 100@0 or 100@7 returns true, 99@3 is checked and
                            // passed over, and 101@1 returns true.
                            if (quantity == decimal.Zero || bestQuantity != quantity)
                                return true;

                            continue;
                        }

                        if (side == QuotePriceType.Bid
                            ? price > bestPrice
                            : price < bestPrice)
                            return true;
                    }
                }

                catch (Exception ex)
                {
                    // A failure is logged, and the method then falls through to return false after
                    // the finally block has applied the levels.
                    Core.Instance.Loggers.Log(ex);
                }

                finally
                {
                    // Runs on every exit, including the early returns, so the side always ends up
                    // holding the diff: a zero quantity deletes its price and any other quantity
                    // sets it.
                    foreach (var level in levels)
                    {
                        if (level.Value != decimal.Zero)
                            this[level.Key] = level.Value;
                        else
                            Remove(level.Key);
                    }
                }

                return false;
            }

            #endregion
        }
    }
}
