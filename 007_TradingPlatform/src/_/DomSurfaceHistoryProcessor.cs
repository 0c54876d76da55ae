/*
 * Builds DOM-surface history items in two ways. AggregateHistory works from stored bid/ask and
 * trade history. ProcessQuote handles live quotes, depth updates and trades, and each live item
 * carries the current aggregated depth snapshot. That snapshot is rebuilt only in Refresh, after a
 * depth quote has set depthChanged. Refresh does nothing until Initialize has set the symbol. Both
 * paths keep item times from going backwards.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Renderers.Chart.DomSurface;

namespace 너 {
class DomSurfaceHistoryProcessor : HistoryProcessor
{
 public Level2Item[] Bids { get; private set; }
 public Level2Item[] Asks { get; private set; }
 public int Level2Count { get; set; }
 public double CustomTickSize { get; set; }

 public DomSurfaceHistoryProcessor()
 {
  Level2Count = 10;
  // NaN means no custom tick size. Refresh also sends NaN when this value equals the symbol's tick
  // size, for example 0.25 against 0.25.
  CustomTickSize = double.NaN;
  // Starts as true so the first Refresh that has a symbol builds the depth snapshot.
  depthChanged = true;
  aggressorCalculator = new AggressorFlagCalculatorItem(100);
 }

 public void Refresh()
 {
  if (depthChanged && symbol != null)
  {
   depthChanged = false;
   var collections = symbol.DepthOfMarket.GetDepthOfMarketAggregatedCollections(new GetDepthOfMarketParameters
   {
    GetLevel2ItemsParameters = new GetLevel2ItemsParameters
    {
     AggregateMethod = AggregateMethod.ByPriceLVL,
     CustomTickSize = Math.Abs(CustomTickSize - symbol.TickSize) < double.Epsilon ? double.NaN : CustomTickSize,
     CalculateCumulative = true,
     LevelsCount = Level2Count
    },
    CalculateImbalancePercent = true
   });
   // The public arrays keep the raw Level2Items. The private arrays hold price and size copies,
   // and every live item refers to them until the next rebuild replaces them.
   Asks = collections.Asks;
   Bids = collections.Bids;
   asks = collections.Asks.Select(level => new DomSurfaceHistoryItemBidAskItem(level)).ToArray();
   bids = collections.Bids.Select(level => new DomSurfaceHistoryItemBidAskItem(level)).ToArray();
  }

  // Does nothing before the first item, and does not add a second gap item while the last one is
  // already a gap.
  if (lastItem == null || lastItem.Gap)
  {
   return;
  }

  // TicksLeft holds DateTime ticks of 100 ns, so 100 ms is 1,000,000 ticks. The gap item repeats
  // the last bid and ask, has no trade, and is placed 10 ticks later.
  if (new TimeSpan(Core.Instance.TimeUtils.DateTimeUtcNow.Ticks - lastItem.TicksLeft).TotalMilliseconds > 100)
  {
   AddItem(lastItem.TicksLeft + 10, lastItem.Bid, lastItem.Ask, 0, 0, AggressorFlag.NotSet, TickDirection.Undefined, true);
  }
 }

 public override void Initialize(HistoryRequestParameters historyRequestParameters)
 {
  symbol = historyRequestParameters.Symbol;
 }

 public override IList<IHistoryItem> AggregateHistory(HistoryHolder historyHolder)
 {
  var result = new List<IHistoryItem>();

  // Returns an empty list when the holder is not a BidAskHistoryHolder or when either history list
  // is null.
  if (!(historyHolder is BidAskHistoryHolder holder) || holder.BidAskHistory == null || holder.History == null)
  {
   return result;
  }

  // OrderBy is a stable sort, so when a bid/ask item and a trade share a time, the bid/ask item
  // stays first.
  var items = holder.BidAskHistory.Concat(holder.History).OrderBy(historyItem => historyItem.TicksLeft).ToArray();
  // This calculator is separate from the live one, so replaying history leaves the live aggressor
  // state unchanged.
  var calculator = new AggressorFlagCalculatorItem(100);
  DomSurfaceHistoryItem previous = null;

  foreach (var historyItem in items)
  {
   DomSurfaceHistoryItem current = null;

   if (historyItem is HistoryItemTick tick)
   {
    current = new DomSurfaceHistoryItem
    {
     TicksLeft = tick.TicksLeft,
     Bid = tick.Bid,
     Ask = tick.Ask,
     Aggressor = AggressorFlag.NotSet
    };
    calculator.CollectBidAsk(tick.TicksLeft, tick.Bid, tick.Ask);
   }
   else if (historyItem is HistoryItemLast trade)
   {
    current = new DomSurfaceHistoryItem
    {
     TicksLeft = trade.TicksLeft,
     Bid = previous?.Bid ?? double.NaN,
     Ask = previous?.Ask ?? double.NaN,
     Last = trade.Price,
     LastSize = trade.Volume,
     Aggressor = trade.AggressorFlag,
     LastTickDirection = trade.TickDirection
    };

    if (current.Aggressor == AggressorFlag.NotSet)
    {
     current.Aggressor = calculator.CalculateAggressorFlag(trade.TicksLeft, trade.Price);
    }
   }

   if (current != null)
   {
    // If time goes backwards, the item is pushed forward by at least 10 ticks. After 1000, a time
    // of 995 becomes 1005 and a time of 980 becomes 1000.
    if (previous != null && previous.TicksLeft > current.TicksLeft)
    {
     current.TicksLeft += Math.Max(10, previous.TicksLeft - current.TicksLeft);
    }

    result.Add(current);
    previous = current;
   }
  }

  return result;
 }

 public override void ProcessQuote(MessageQuote messageQuote)
 {
  switch (messageQuote)
  {
   case Quote quote:
   {
    // When a depth snapshot exists, the bid and ask come from its first levels rather than from
    // the quote.
    if (Bids != null && Bids.Length > 0 && Asks != null && Asks.Length > 0)
    {
     AddItem(quote.Time.Ticks, Bids[0].Price, Asks[0].Price, 0, 0, AggressorFlag.NotSet, TickDirection.Undefined);
    }
    else
    {
     AddItem(quote.Time.Ticks, quote.Bid, quote.Ask, 0, 0, AggressorFlag.NotSet, TickDirection.Undefined);
    }

    // The calculator still collects the quote's own bid and ask, even when the item used depth
    // prices.
    aggressorCalculator.CollectBidAsk(quote.Time.Ticks, quote.Bid, quote.Ask);
   }
    break;
   case Level2Quote:
   case DOMQuote:
    depthChanged = true;
    break;
   case Last last:
   {
    // Trades are dropped until a quote has produced an item, because the trade item borrows that
    // item's bid and ask.
    if (lastItem == null)
    {
     return;
    }

    var aggressor = last.AggressorFlag;
    if (aggressor == AggressorFlag.NotSet)
    {
     aggressor = aggressorCalculator.CalculateAggressorFlag(last.Time.Ticks, last.Price);
    }

    AddItem(last.Time.Ticks, lastItem.Bid, lastItem.Ask, last.Price, last.Size, aggressor, last.TickDirection);
   }
    break;
  }
 }

 private void AddItem(long ticks, double bid, double ask, double lastPrice, double lastSize, AggressorFlag aggressor, TickDirection tickDirection, bool gap = false)
 {
  var item = new DomSurfaceHistoryItem
  {
   TicksLeft = ticks,
   Bid = bid,
   Ask = ask,
   Last = lastPrice,
   LastSize = lastSize,
   Aggressor = aggressor,
   Bids = bids,
   Asks = asks,
   Gap = gap,
   LastTickDirection = tickDirection
  };

  // Applies the same forward shift as AggregateHistory, measured against the last live item.
  if (lastItem != null && lastItem.TicksLeft > item.TicksLeft)
  {
   item.TicksLeft += Math.Max(10, lastItem.TicksLeft - item.TicksLeft);
  }

  // lastItem is updated before the event is raised, so handlers that call Refresh see this item.
  lastItem = item;

  OnNewHistoryItem(new HistoryEventArgs {HistoryItem = item});
 }

 private Symbol symbol;
 private bool depthChanged;
 private DomSurfaceHistoryItemBidAskItem[] asks;
 private DomSurfaceHistoryItemBidAskItem[] bids;
 private DomSurfaceHistoryItem lastItem;
 private readonly AggressorFlagCalculatorItem aggressorCalculator;
}
}
