/*
 * Builds order-book (DOM) snapshots and hands one out every N updates, where N is the TicksCount
 * of the request's aggregation. Historical data enters through AggregateHistory, either as raw
 * level-2 rows or as DOM items already grouped by a smaller count. Live data enters through
 * ProcessQuote. Both paths run through the two UpdateDom overloads, which share currentDom and
 * updatesCount, so Initialize must run first to set N and zero the counter. A finished snapshot is
 * handed out, and a copy of it becomes the book that later updates change.
 */
namespace HistoryProcessorDomByUpdatesCount
{
    using Resources;
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Integration;

    public sealed class HistoryProcessorDomByUpdatesCount : HistoryProcessor
    {
        private int updatesPerItem;
        /// <summary>
        /// Book being built; after each snapshot it is replaced by a copy of that snapshot.
        /// </summary>
        private HistoryItemDom currentDom;
        /// <summary>
        /// Updates counted since the last snapshot; it is reset to zero whenever one is produced.
        /// </summary>
        private int updatesCount;
        
        /// <summary>
        /// Returns a descriptor aggregation constructed with argument 1; it reads no state of this
        /// processor.
        /// </summary>
        public static HistoryAggregation GetInfo()
        {
            return (HistoryAggregation)new HistoryAggregationDomByUpdatesCount(1);
        }

        public override SubscribeQuoteType? GetSubscribeQuoteType => SubscribeQuoteType.Level2;

        public override void Initialize(HistoryRequestParameters historyRequestParameters)
        {
            // Any other aggregation type is rejected before base initialization runs.
            if (!(historyRequestParameters.Aggregation is HistoryAggregationDomByUpdatesCount aggregation))
                throw new InvalidOperationException(StringTable.AggregationNotSupported() + historyRequestParameters.Aggregation.Name);
            base.Initialize(historyRequestParameters);
            // The requested TicksCount becomes N, the number of updates per snapshot.
            this.updatesPerItem = aggregation.TicksCount;
            this.updatesCount = 0;
        }

        public override IList<IHistoryItem> AggregateHistory(HistoryHolder historyHolder)
        {
            if (historyHolder == null)
                throw new ArgumentNullException(StringTable.HistoryHolderParameter());
            if (historyHolder.History == null)
                throw new ArgumentNullException(StringTable.HistoryParameter());
            // The holder's own aggregation decides how its items are counted.
            switch (historyHolder.RequestParameters.Aggregation)
            {
                case HistoryAggregationLevel2 _:
                    // Raw level-2 rows: only HistoryItemLevel2 items are kept, each counts as one
                    // update inside UpdateDom, and the nulls returned between snapshots are
                    // dropped; with N = 3, six rows give two snapshots.
                    return (IList<IHistoryItem>)historyHolder.History.OfType<HistoryItemLevel2>().Select<HistoryItemLevel2, HistoryItemDom>(new Func<HistoryItemLevel2, HistoryItemDom>(this.UpdateDom)).Where<HistoryItemDom>(item => item != null).ToList<IHistoryItem>();
                case HistoryAggregationDomByUpdatesCount aggregation:
                    // Each source item already stands for TicksCount updates, so N must be a whole
                    // multiple of it: N = 10 over items of 5 works, N = 10 over items of 3 throws.
                    if (this.updatesPerItem % aggregation.TicksCount != 0)
                        throw new ArgumentNullException(StringTable.TicksCountMismatch());
                    List<IHistoryItem> historyItemList = new List<IHistoryItem>();
                    foreach (HistoryItemDom domItem in historyHolder.History)
                    {
                        // With N = 10 and groups of 5, the first item returns null and the second
                        // produces a snapshot.
                        this.updatesCount += aggregation.TicksCount;
                        // This overload replaces the book with a copy of the item rather than
                        // merging rows into it.
                        HistoryItemDom historyItemDom = this.UpdateDom(domItem);
                        if (historyItemDom != null)
                            historyItemList.Add((IHistoryItem)historyItemDom);
                    }
                    return (IList<IHistoryItem>)historyItemList;
                default:
                    throw new ArgumentNullException(StringTable.HistoryAggregationNotSupported() + historyHolder.RequestParameters.Aggregation.Name);
            }
        }

        public override void ProcessQuote(MessageQuote messageQuote)
        {
            switch (messageQuote)
            {
                case Level2Quote level2Quote:
                    HistoryItemDom historyItemDom = this.UpdateDom(new HistoryItemLevel2(level2Quote));
                    // No snapshot yet, so listeners get the book still being built as an update to
                    // the current item.
                    if (historyItemDom == null)
                    {
                        this.OnHistoryItemUpdated(new HistoryEventArgs()
                        {
                            HistoryItem = (IHistoryItem)this.currentDom
                        });
                        break;
                    }
                    this.updatesCount = 0;
                    // N was reached, so the finished snapshot is announced as a new item;
                    // currentDom already holds a copy of it for further updates.
                    this.OnNewHistoryItem(new HistoryEventArgs()
                    {
                        HistoryItem = (IHistoryItem)historyItemDom
                    });
                    break;
                case DOMQuote domQuote:
                    // A whole DOM quote counts as one update here, because this UpdateDom overload
                    // does not count on its own.
                    ++this.updatesCount;
                    HistoryItemDom historyItemDom2 = this.UpdateDom(new HistoryItemDom(domQuote));
                    if (historyItemDom2 == null)
                    {
                        this.OnHistoryItemUpdated(new HistoryEventArgs()
                        {
                            HistoryItem = (IHistoryItem)this.currentDom
                        });
                        break;
                    }
                    this.updatesCount = 0;
                    this.OnNewHistoryItem(new HistoryEventArgs()
                    {
                        HistoryItem = (IHistoryItem)historyItemDom2
                    });
                    break;
            }
        }

        /// <summary>
        /// Merges one level-2 row into the book by side and Id, counts it as one update, and
        /// returns the finished book once the count reaches N, otherwise null.
        /// </summary>
        private HistoryItemDom UpdateDom(HistoryItemLevel2 level2Item)
        {
            updatesCount++;
            // With no book yet, a closed row is ignored and the first open row starts the book; a
            // PriceType other than Bid or Ask adds nothing.
            if (this.currentDom == null)
            {
                if (level2Item.Closed)
                    return (HistoryItemDom)null;
                this.currentDom = new HistoryItemDom();
                switch (level2Item.PriceType)
                {
                    case QuotePriceType.Bid:
                        this.currentDom.Bids.Add(new HistoryItemLevel2(level2Item));
                        break;
                    case QuotePriceType.Ask:
                        this.currentDom.Asks.Add(new HistoryItemLevel2(level2Item));
                        break;
                }
            }
            else
            {
                switch (level2Item.PriceType)
                {
                    case QuotePriceType.Bid:
                        // A known Id is removed when closed and otherwise replaced by a copy; an
                        // unknown Id is appended unless closed, in arrival order with no sorting
                        // here.
                        int index1 = this.currentDom.Bids.FindIndex(item => item.Id == level2Item.Id);
                        if (index1 >= 0)
                        {
                            if (level2Item.Closed)
                            {
                                this.currentDom.Bids.RemoveAt(index1);
                                break;
                            }
                            this.currentDom.Bids[index1] = new HistoryItemLevel2(level2Item);
                            break;
                        }
                        if (level2Item.Closed)
                            break;
                        this.currentDom.Bids.Add(new HistoryItemLevel2(level2Item));
                        break;
                    case QuotePriceType.Ask:
                        int index2 = this.currentDom.Asks.FindIndex(item => item.Id == level2Item.Id);
                        if (index2 >= 0)
                        {
                            if (level2Item.Closed)
                            {
                                this.currentDom.Asks.RemoveAt(index2);
                                break;
                            }
                            this.currentDom.Asks[index2] = new HistoryItemLevel2(level2Item);
                            break;
                        }
                        if (level2Item.Closed)
                            break;
                        this.currentDom.Asks.Add(new HistoryItemLevel2(level2Item));
                        break;
                }
            }
            this.currentDom.TicksLeft = level2Item.TicksLeft;
            // With N = 3, the first two calls return null and the third resets the counter and
            // returns the book.
            if (this.updatesCount < this.updatesPerItem)
                return (HistoryItemDom)null;
            this.updatesCount = 0;
            HistoryItemDom completedDom = this.currentDom;
            // A copy becomes the working book, so depth carries into the next snapshot while the
            // returned object is left out of later edits.
            this.currentDom = new HistoryItemDom(this.currentDom);
            return completedDom;
        }

        /// <summary>
        /// Takes a whole DOM item as the new book; callers advance updatesCount first, and the
        /// snapshot returned is a separate copy that later replacements do not touch.
        /// </summary>
        private HistoryItemDom UpdateDom(HistoryItemDom domItem)
        {
            this.currentDom = new HistoryItemDom(domItem);
            if (this.updatesCount < this.updatesPerItem)
                return (HistoryItemDom)null;
            this.updatesCount = 0;
            return new HistoryItemDom(this.currentDom);
        }
    }
}
