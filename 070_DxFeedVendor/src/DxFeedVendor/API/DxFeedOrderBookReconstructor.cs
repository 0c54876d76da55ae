/*
 * Rebuilds a per-symbol order book from a stream of order events, keeping asks and bids keyed by
 * order index. Push applies each event to the two dictionaries, then uses the snapshot flags to
 * decide what to raise. While a snapshot is arriving nothing is raised; after it ends, the full
 * book is raised once through OnOrderbookSnapshot; after that, each change is raised through
 * OnOrderbookUpdate. ClearState resets both the book and the snapshot tracking, and it also runs
 * when a snapshot begins.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using com.dxfeed.api.candle;
using com.dxfeed.api.data;
using com.dxfeed.api.events;

namespace DxFeedVendor.API
{
    internal class DxFeedOrderBookReconstructor
    {
        /// <summary>
        /// True until a snapshot has ended; while it is false, SnapshotBegin and SnapshotEnd flags
        /// are ignored until ClearState sets it again.
        /// </summary>
        private bool checkSnapshotEventFlags;
        /// <summary>
        /// isSnapshot marks the span between SnapshotBegin and SnapshotEnd; hasSnapshot marks a
        /// completed snapshot that has not yet been raised.
        /// </summary>
        private bool isSnapshot;
        private bool hasSnapshot;

        private readonly Dictionary<long, IDxOrder> asksDict;
        private readonly Dictionary<long, IDxOrder> bidsDict;

        public event OnOrderBookSnapshotHandler OnOrderbookSnapshot;
        public event OnOrderBookUpdateHandler OnOrderbookUpdate;

        public DxFeedOrderBookReconstructor(CandleSymbol symbol)
        {
            this.CandleSymbol = symbol;
            this.checkSnapshotEventFlags = true;

            this.asksDict = [];
            this.bidsDict = [];

            this.ClearState();
        }

        internal CandleSymbol CandleSymbol { get; }

        public void Push(IDxOrder order)
        {
            bool txPendings = order.EventFlags.HasFlag(EventFlag.TxPending);
            bool removeEvent = order.EventFlags.HasFlag(EventFlag.RemoveEvent);
            // A snapshot starts from an empty book, so the order that begins it is stored after the clear.
            if (this.checkSnapshotEventFlags && order.EventFlags.HasFlag(EventFlag.SnapshotBegin))
                this.ClearState();

            var asksModified = false;
            var bidsModified = false;
            // An undefined side or a remove flag deletes the index from both sides; each modified
            // flag is true only if that side actually held the index.
            if (order.Side == Side.Undefined || removeEvent)
            {
                asksModified = this.asksDict.Remove(order.Index);
                bidsModified = this.bidsDict.Remove(order.Index);
            }
            else if (order.Side == Side.Buy)
            {
                // A Buy with a NaN price is not stored, but it still removes the same index from
                // the asks, so an index is never kept on both sides.
                if (!double.IsNaN(order.Price))
                    this.bidsDict[order.Index] = order;
                asksModified = this.asksDict.Remove(order.Index);
            }
            else if (order.Side == Side.Sell)
            {
                if (!double.IsNaN(order.Price))
                    this.asksDict[order.Index] = order;
                bidsModified = this.bidsDict.Remove(order.Index);
            }

            if (this.checkSnapshotEventFlags)
            {
                if (order.EventFlags.HasFlag(EventFlag.SnapshotBegin))
                {
                    this.isSnapshot = true;
                    this.hasSnapshot = false;
                }

                // SnapshotEnd only counts after a SnapshotBegin; once it counts, flag checking
                // stops, so later snapshot flags no longer clear the book.
                if (order.EventFlags.HasFlag(EventFlag.SnapshotEnd) && this.isSnapshot)
                {
                    this.isSnapshot = false;
                    this.hasSnapshot = true;
                    this.checkSnapshotEventFlags = false;
                }
            }
            // While TxPending is set, the completed snapshot is held back; the first later event
            // without it is applied and then the book is raised. Example: events A
            // (SnapshotBegin), B, C (SnapshotEnd with TxPending) and D (no flags) raise one
            // snapshot after D, holding A to D, and no update for any of them.
            if (this.hasSnapshot)
            {
                if (!txPendings)
                {
                    // The handlers receive the dictionaries' live Values views, which later pushes
                    // keep changing.
                    this.OnOrderbookSnapshot?.Invoke(this.CandleSymbol.ToString(), this.asksDict.Values, this.bidsDict.Values);
                    this.isSnapshot = false;
                    this.hasSnapshot = false;
                }
                return;
            }

            if (!this.isSnapshot)
            {
                // A remove for an index not in the book changes nothing and raises no update.
                if (removeEvent && (!asksModified && !bidsModified))
                    return;

                // For an add, both modified flags are false unless the index was taken off the
                // opposite side.
                this.OnOrderbookUpdate?.Invoke(
                    this.CandleSymbol.ToString(),
                    order,
                    asksModified,
                    bidsModified,
                    removeEvent);
            }
        }

        /// <summary>
        /// Empties the book and rearms snapshot detection, so the next SnapshotBegin is honoured
        /// again.
        /// </summary>
        public void ClearState()
        {
            this.isSnapshot = false;
            this.hasSnapshot = false;
            this.checkSnapshotEventFlags = true;
            asksDict.Clear();
            bidsDict.Clear();
        }
    }
}
