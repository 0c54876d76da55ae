/*
 * Builds order-book snapshots that merge levels sharing a price and can keep only the best N
 * levels on each side. Initialize replaces the request's aggregation with a by-time or
 * by-update-count DOM aggregation, then creates an inner processor from it through
 * Core.Instance.HistoryAggregations and subscribes to its events. Stored history and live quotes
 * both pass through that inner processor, and each HistoryItemDom it produces goes through
 * Aggregate before it is returned or raised again as this processor's own event. Initialize must
 * run first, because the quote-type property, AggregateHistory and ProcessQuote all dereference
 * the inner processor.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using TradingPlatform.BusinessLayer;

namespace HistoryProcessorDomByTime
{
    

public sealed class HistoryProcessorDomAggregated : HistoryProcessor
{
    /// <summary>
    /// Holds the latest aggregated snapshot, written by AggregateHistory and by both inner event
    /// handlers.
    /// </summary>
    private HistoryItemDom lastItem;

    private IHistoryProcessor innerProcessor;

    /// <summary>
    /// Sets the maximum number of levels per side. Zero means no limit, and Initialize rejects
    /// negative values.
    /// </summary>
    private int priceLevelsLimit;

    public static HistoryAggregation GetInfo() => new HistoryAggregationDomAggregated(Period.SECOND1);

    public override SubscribeQuoteType? GetSubscribeQuoteType => this.innerProcessor.GetSubscribeQuoteType;

    public override void Initialize(HistoryRequestParameters historyRequestParameters)
    {
        if (!(historyRequestParameters.Aggregation is HistoryAggregationDomAggregated historyAggregationOrderBook))
            throw new InvalidOperationException(a.ah.냎() + historyRequestParameters.Aggregation.Name);
        // This runs before the aggregation is replaced below, so the base class receives the
        // original aggregated request.
        base.Initialize(historyRequestParameters);
        this.priceLevelsLimit = historyAggregationOrderBook.PriceLevelsLimit;
        if (this.priceLevelsLimit < 0)
            throw new InvalidOperationException(a.ah.낷());
        // The caller's parameters object is changed here. A tick-based period becomes a
        // DOM-by-updates-count aggregation that uses the period multiplier as the count; any other
        // period becomes a DOM-by-time aggregation with the same period.
        if (historyAggregationOrderBook.Period.BasePeriod == BasePeriod.Tick)
            historyRequestParameters.Aggregation = (HistoryAggregation)new HistoryAggregationDomByUpdatesCount(historyAggregationOrderBook.Period.PeriodMultiplier);
        else
            historyRequestParameters.Aggregation = (HistoryAggregation)new HistoryAggregationDomByTime(historyAggregationOrderBook.Period);
        this.innerProcessor = Core.Instance.HistoryAggregations.CreateHistoryProcessor(historyRequestParameters);
        if (this.innerProcessor == null)
            throw new InvalidOperationException(a.ah.냂());
        this.innerProcessor.NewHistoryItem += new HistoryEventHandler(this.OnInnerNewHistoryItem);
        this.innerProcessor.HistoryItemUpdated += new HistoryEventHandler(this.OnInnerHistoryItemUpdated);
    }

    public override IList<IHistoryItem> AggregateHistory(HistoryHolder historyHolder)
    {
        if (historyHolder == null)
            throw new ArgumentNullException(a.ah.낰());
        if (historyHolder.History == null)
            throw new ArgumentNullException(a.ah.낣());
        // Items that are not HistoryItemDom are dropped before aggregation.
        List<IHistoryItem> list = this.innerProcessor.AggregateHistory(historyHolder).OfType<HistoryItemDom>().Select<HistoryItemDom, HistoryItemDom>((Func<HistoryItemDom, HistoryItemDom>)(item => this.Aggregate(item))).ToList<IHistoryItem>();
        this.lastItem = list.LastOrDefault<IHistoryItem>() as HistoryItemDom;
        return list;
    }

    public override void ProcessQuote(MessageQuote messageQuote) => this.innerProcessor.ProcessQuote(messageQuote);

    private void OnInnerNewHistoryItem(object sender, HistoryEventArgs e)
    {
        if (!(e.HistoryItem is HistoryItemDom historyItemDom))
            return;
        this.lastItem = this.Aggregate(historyItemDom);
        this.OnNewHistoryItem(new HistoryEventArgs()
        {
            HistoryItem = (IHistoryItem)this.lastItem
        });
    }

    private void OnInnerHistoryItemUpdated(object sender, HistoryEventArgs e)
    {
        if (!(e.HistoryItem is HistoryItemDom historyItemDom))
            return;
        this.lastItem = this.Aggregate(historyItemDom);
        this.OnHistoryItemUpdated(new HistoryEventArgs()
        {
            HistoryItem = (IHistoryItem)this.lastItem
        });
    }

    /// <summary>
    /// Bids are sorted high to low and asks low to high before truncation, so a limit keeps the
    /// highest bids and the lowest asks. For example, with a limit of 2, bids at 10.0 size 1, 10.0
    /// size 2, 9.5 and 9.0 become 10.0 size 3 followed by 9.5.
    /// </summary>
    private HistoryItemDom Aggregate(HistoryItemDom item) => new HistoryItemDom()
    {
        TicksLeft = item.TicksLeft,
        Bids = this.TakeLevels((IEnumerable<HistoryItemLevel2>)GroupByPrice((IEnumerable<HistoryItemLevel2>)item.Bids).OrderByDescending<HistoryItemLevel2, double>((Func<HistoryItemLevel2, double>)(level => level.Price))).ToList<HistoryItemLevel2>(),
        Asks = this.TakeLevels((IEnumerable<HistoryItemLevel2>)GroupByPrice((IEnumerable<HistoryItemLevel2>)item.Asks).OrderBy<HistoryItemLevel2, double>((Func<HistoryItemLevel2, double>)(level => level.Price))).ToList<HistoryItemLevel2>()
    };

    private IEnumerable<HistoryItemLevel2> TakeLevels(IEnumerable<HistoryItemLevel2> levels) => this.priceLevelsLimit == 0 ? levels : levels.Take<HistoryItemLevel2>(this.priceLevelsLimit);

    /// <summary>
    /// Levels are merged only when their Price values are exactly equal as doubles. The merged
    /// level takes the price's string form as its Id, the summed size, the first level's price type
    /// and the largest TicksLeft.
    /// </summary>
    private static IEnumerable<HistoryItemLevel2> GroupByPrice(IEnumerable<HistoryItemLevel2> levels) => levels.GroupBy<HistoryItemLevel2, double>((Func<HistoryItemLevel2, double>)(level => level.Price)).Select<IGrouping<double, HistoryItemLevel2>, HistoryItemLevel2>((Func<IGrouping<double, HistoryItemLevel2>, HistoryItemLevel2>)(group => new HistoryItemLevel2()
    {
        Id = group.Key.ToString(),
        Price = group.Key,
        Size = group.Sum<HistoryItemLevel2>((Func<HistoryItemLevel2, double>)(level => level.Size)),
        PriceType = group.First<HistoryItemLevel2>().PriceType,
        TicksLeft = group.Max<HistoryItemLevel2>((Func<HistoryItemLevel2, long>)(level => ((HistoryItem)level).TicksLeft))
    }));
}
}
namespace Extensions
{
    /// <summary>
    /// Performs the same attribute lookups as AssemblyAttributeExtensions and is the version
    /// AssemblyIdentityGuard calls.
    /// </summary>
    internal static class AssemblyInfoExtensions
  {
    public static string GetProduct(this Assembly assembly) => GetAttribute<AssemblyProductAttribute>(assembly)?.Product;

    /// <summary>
    /// Falls back to the file version when no AssemblyVersionAttribute is found, and returns null
    /// if neither attribute exists.
    /// </summary>
    public static string GetVersion(this Assembly assembly) => GetAttribute<AssemblyVersionAttribute>(assembly)?.Version ?? GetAttribute<AssemblyFileVersionAttribute>(assembly)?.Version;

    public static TAttribute GetAttribute<TAttribute>(this Assembly assembly) where TAttribute : Attribute => assembly.GetCustomAttributes(typeof (TAttribute), false).FirstOrDefault<object>() as TAttribute;
  }
}
