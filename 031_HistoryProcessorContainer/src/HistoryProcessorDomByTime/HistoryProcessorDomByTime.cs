/*
 * Turns level-2 updates or full DOM snapshots into order-book snapshots that are emitted at most
 * once per configured period. ApplyLevel2 edits a running snapshot one level at a time, while
 * ApplyDom replaces it outright. Both return the snapshot only when at least one period has passed
 * since the last emission, and null otherwise. AggregateHistory feeds stored history through the
 * same methods and keeps only the emitted snapshots. ProcessQuote raises a new-item event for an
 * emitted snapshot, or an update event carrying the running one. Because currentDom and
 * lastEmitTime are shared by history and live processing, history processed first sets the timing
 * baseline for live quotes.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace HistoryProcessorDomByTime
{

/// <summary>
/// The child of HistoryProcessor should provide processing histories for persistent storage or strategies.
/// </summary>
public sealed class HistoryProcessorDomByTime : HistoryProcessor {
    /// <summary>
    /// Holds the running snapshot being built, which stays null until the first level-2 update or
    /// DOM snapshot arrives.
    /// </summary>
    private TradingPlatform.BusinessLayer.HistoryItemDom currentDom;
    private Period period;
    /// <summary>
    /// Records the time of the last emitted snapshot. Its default value has zero ticks, so the
    /// first item normally emits at once.
    /// </summary>
    private DateTime lastEmitTime;
    
    /// <summary>
    /// Used to delivery information about an aggregation to the end user.
    /// </summary>
    public static HistoryAggregation GetInfo() => new HistoryAggregationDomByTime(Period.SECOND1);

    /// <summary>
    /// Defines a quote type to subscribe to build a history.
    /// </summary>
    /// <returns>Returns <see cref="!:SubscribeQuoteType.Level2" /> subscription type.</returns>
    public override SubscribeQuoteType? GetSubscribeQuoteType => new SubscribeQuoteType?(SubscribeQuoteType.Level2);

    /// <summary>
    /// This method is called right after instance was created and placed to the pool.
    /// </summary>
    /// <param name="historyRequestParameters">Historical data parameters <see cref="T:TradingPlatform.BusinessLayer.HistoryRequestParameters" />.</param>
    public override void Initialize(HistoryRequestParameters historyRequestParameters)
    {
        if (!(historyRequestParameters.Aggregation is HistoryAggregationDomByTime aggregationDomByTime))
            throw new InvalidOperationException(a.ah.냎() + historyRequestParameters.Aggregation.Name);
        base.Initialize(historyRequestParameters);
        // Only DOM-by-time aggregations are accepted, and their period sets the emission interval.
        this.period = aggregationDomByTime.Period;
    }

    /// <summary>This method is used to form a history of quotes to the required period.</summary>
    /// <param name="historyHolder">Provides history and parameters of requested history.  If takeLast was set in request parameters return value from this function will be discarded.</param>
    /// <returns>History collection for the required period.</returns>
    public override IList<IHistoryItem> AggregateHistory(HistoryHolder historyHolder)
    {
        if (historyHolder == null)
            throw new ArgumentNullException(a.ah.낰());
        if (historyHolder.History == null)
            throw new ArgumentNullException(a.ah.낣());


        // The stored history's own aggregation decides the input form. Level-2 items are applied
        // one by one to the running book, DOM items replace it, and any other aggregation throws.
        if (historyHolder.RequestParameters.Aggregation is HistoryAggregationLevel2) {
            return historyHolder.History.OfType<HistoryItemLevel2>()
                .Select(item => this.ApplyLevel2(item))
                .Where(item => item != null).ToList<IHistoryItem>();
        } else if (historyHolder.RequestParameters.Aggregation is HistoryAggregationDomByTime) {
            return historyHolder.History.OfType<HistoryItemDom>()
                .Select(item => this.ApplyDom(item))
                .Where(item => item != null).ToList<IHistoryItem>();
        } else {
            throw new ArgumentNullException(a.ah.낤() + historyHolder.RequestParameters.Aggregation.Name);
        }

    }

    /// <summary>This method is used to process incoming quotes.</summary>
    /// <param name="messageQuote">Incoming quote.</param>
    public override void ProcessQuote(MessageQuote messageQuote)
    {
        // Quotes that are neither Level2Quote nor DOMQuote are ignored and raise no event.
        if (messageQuote is Level2Quote level2Quote)
        {
            HistoryItemLevel2 level2Item = new HistoryItemLevel2(level2Quote);
            HistoryItemDom completedItem = ApplyLevel2(level2Item);
            // A throttled update still notifies listeners, passing the partly built current
            // snapshot.
            if (completedItem == null)
            {
                this.OnHistoryItemUpdated(new HistoryEventArgs()
                {
                    HistoryItem = (IHistoryItem) this.currentDom
                });
            }
            else
            {
                this.OnNewHistoryItem(new HistoryEventArgs()
                {
                    HistoryItem = (IHistoryItem) completedItem
                });
            }
            
        }
        else if (messageQuote is DOMQuote domQuote)
        {
            
            HistoryItemDom completedItem = ApplyDom(new HistoryItemDom(domQuote));
            if (completedItem == null)
            {
                this.OnHistoryItemUpdated(new HistoryEventArgs()
                {
                    HistoryItem = (IHistoryItem)this.currentDom
                });
            }
            else
            {

                this.OnNewHistoryItem(new HistoryEventArgs()
                {
                    HistoryItem = (IHistoryItem)completedItem
                });
            }
        }
    }


    private HistoryItemDom ApplyLevel2(HistoryItemLevel2 level2Item) {
        HistoryItemLevel2 historyItemLevel2 = level2Item;
        // The first level seeds a new snapshot directly. In both branches, price types other than
        // Bid and Ask are skipped.
        if (this.currentDom == null)
        {
            this.currentDom = new TradingPlatform.BusinessLayer.HistoryItemDom();

            switch (historyItemLevel2.PriceType)
            {
                case QuotePriceType.Bid:
                    this.currentDom.Bids.Add((HistoryItemLevel2)new HistoryItemLevel2(historyItemLevel2));
                    break;
                case QuotePriceType.Ask:
                    this.currentDom.Asks.Add((HistoryItemLevel2)new HistoryItemLevel2(historyItemLevel2));
                    break;
            }
        }
        else
        {
            switch (historyItemLevel2.PriceType)
            {
                case QuotePriceType.Bid:
                    // Levels are matched by Id. A closed level is removed, an open one is replaced
                    // by a copy, and an unmatched open level is appended, while an unmatched
                    // closed level is ignored.
                    int index1 = currentDom.Bids.FindIndex((Predicate<HistoryItemLevel2>)(level => level.Id == historyItemLevel2.Id));
                    if (index1 >= 0)
                    {
                        if (historyItemLevel2.Closed)
                            this.currentDom.Bids.RemoveAt(index1);
                        else
                            this.currentDom.Bids[index1] = (HistoryItemLevel2)new HistoryItemLevel2(historyItemLevel2);
                    }
                    else if (!historyItemLevel2.Closed)
                        this.currentDom.Bids.Add((HistoryItemLevel2)new HistoryItemLevel2(historyItemLevel2));
                    break;
                case QuotePriceType.Ask:
                    int index2 = currentDom.Asks.FindIndex((Predicate<HistoryItemLevel2>)(level => level.Id == historyItemLevel2.Id));
                    if (index2 >= 0)
                    {
                        if (historyItemLevel2.Closed)
                            this.currentDom.Asks.RemoveAt(index2);
                        else
                            this.currentDom.Asks[index2] = (HistoryItemLevel2)new HistoryItemLevel2(historyItemLevel2);
                    }
                    else if (!historyItemLevel2.Closed)
                        this.currentDom.Asks.Add((HistoryItemLevel2)new HistoryItemLevel2(historyItemLevel2));
                    break;
            }
        }
        this.currentDom.TicksLeft = ((HistoryItem) historyItemLevel2).TicksLeft;
        // Throttles on elapsed ticks. For example, with period.Ticks of 100 and the last emission
        // at tick 1000, an update at tick 1040 returns null, while one at tick 1120 is emitted and
        // moves lastEmitTime to that update's time.
        if (((HistoryItem) historyItemLevel2).TicksLeft - this.lastEmitTime.Ticks < this.period.Ticks)
            return (HistoryItemDom) null;
        this.lastEmitTime = ((HistoryItem) historyItemLevel2).TimeLeft;
        HistoryItemDom historyItemDom = this.currentDom;
        // The emitted object is returned unchanged, and building continues on a new HistoryItemDom
        // constructed from it, so later updates are not applied to the returned object itself.
        this.currentDom = new HistoryItemDom(this.currentDom);
        return historyItemDom;
    }

    private HistoryItemDom ApplyDom(HistoryItemDom domItem) {
        // While throttled, the incoming snapshot object itself becomes currentDom, and that object
        // is what ProcessQuote sends in the update event.
        this.currentDom = domItem;
        if (((HistoryItem) domItem).TicksLeft - this.lastEmitTime.Ticks < this.period.Ticks)
            return (HistoryItemDom) null;
        this.lastEmitTime = ((HistoryItem) domItem).TimeLeft;
        // After an emission, currentDom holds a new HistoryItemDom constructed from the emitted
        // snapshot rather than the emitted object.
        this.currentDom = new HistoryItemDom(domItem);
        return domItem;
    }
}
}
