/*
 * Turns live quote, trade and mark messages into single-tick history items and passes stored tick
 * history through unchanged. A static constructor runs assembly checks before the type is first
 * used. Initialize must run first: it fixes the history type, which picks the live subscription,
 * and reads whether trade ticks come with a server-side direction. AggregateHistory seeds lastItem
 * with the final stored item. ProcessQuote then compares each live message with lastItem to set
 * tick directions, stores the new item as lastItem and raises the new-item event.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;

namespace HistoryProcessorTick
{
    public sealed class HistoryProcessorTick : HistoryProcessor
    {
        /// <summary>
        /// Default aggregation: tick history built from trades (HistoryType.Last).
        /// </summary>
        public static HistoryAggregation GetInfo()
        {
            return new HistoryAggregationTick(HistoryType.Last);
        }

        private HistoryType historyType;

        /// <summary>
        /// Maps the history type set by Initialize to the live feed to subscribe to; bid, ask,
        /// bid-ask and midpoint all need quotes, and any other type yields null.
        /// </summary>
        public override SubscribeQuoteType? GetSubscribeQuoteType => historyType switch
        {
            HistoryType.Last => SubscribeQuoteType.Last,
            HistoryType.Bid or HistoryType.Ask or HistoryType.BidAsk or HistoryType.Midpoint => SubscribeQuoteType.Quote,
            HistoryType.Mark => SubscribeQuoteType.Mark,
            _ => null,
        };

        /// <summary>
        /// Runs once before the type is first used; each check ends the process if either
        /// assembly's signature, or their product name and version, is not accepted.
        /// </summary>
        static HistoryProcessorTick()
        {
            Integrity.AssemblySignatureCheck.Verify(typeof(TradingPlatform.BusinessLayer.Core).Assembly.Location);
            Integrity.AssemblySignatureCheck.Verify(typeof(HistoryProcessorTick).Assembly.Location);
            Integrity.AssemblyVersionCheck.Verify(typeof(TradingPlatform.BusinessLayer.Core).Assembly, typeof(HistoryProcessorTick).Assembly);
        }

        /// <summary>
        /// Stays false unless Initialize finds symbol history metadata that reports server-side
        /// tick direction.
        /// </summary>
        private bool serverSideTickDirectionAvailable;

        public override void Initialize(HistoryRequestParameters historyRequestParameters)
        {
            base.Initialize(historyRequestParameters);

            // Any aggregation other than tick aggregation is rejected, so the history type read
            // below always comes from a tick aggregation.
            if (historyRequestParameters.Aggregation is not HistoryAggregationTick historyAggregationTick)
            {
                throw new InvalidOperationException("Invalid history aggregation info: " + historyRequestParameters.Aggregation.Name);
            }

            historyType = historyAggregationTick.HistoryType;

            // With no symbol or no metadata the flag keeps its value, false on a new instance, and
            // trade directions are then computed locally.
            if (historyRequestParameters.Symbol is not null and { HistoryMetadata: not null })
            {
                serverSideTickDirectionAvailable = historyRequestParameters.Symbol.HistoryMetadata.ServerSideTickDirectionAvailable;
            }
        }

        /// <summary>
        /// Seed for tick-direction comparison; set from stored history, then updated with each live
        /// item, so live items compare against the previous item.
        /// </summary>
        private IHistoryItem lastItem;

        public override IList<IHistoryItem> AggregateHistory(HistoryHolder historyHolder)
        {
            if (historyHolder == null)
            {
                throw new ArgumentNullException(nameof(historyHolder));
            }

            if (historyHolder.History == null)
            {
                throw new ArgumentNullException(nameof(historyHolder.History));
            }

            if (historyHolder.RequestParameters.Aggregation is not HistoryAggregationTick)
            {
                throw new InvalidOperationException("This method only accepts HistoryAggregationTick aggregation");
            }

            // Stored history is returned as is; only its last item is kept, so the first live
            // message has something to compare with. An empty history leaves lastItem null, and
            // the first live tick then gets TickDirection.None.
            lastItem = historyHolder.History.LastOrDefault();

            return historyHolder.History;
        }

        public override void ProcessQuote(MessageQuote messageQuote)
        {
            IHistoryItem newHistoryItem;

            switch (messageQuote)
            {
                case Quote quote:
                {
                    TickDirection bidTickDirection = TickDirection.None;
                    TickDirection askTickDirection = TickDirection.None;

                    // Directions are computed only when the previous item is a quote tick; after a
                    // trade or mark item, or with no seed, both sides stay None.
                    if (lastItem is HistoryItemTick lastTick)
                    {
                        bidTickDirection = Symbol.DetermineTickDirection(lastTick.Bid, quote.Bid, lastTick.BidTickDirection);
                        askTickDirection = Symbol.DetermineTickDirection(lastTick.Ask, quote.Ask, lastTick.AskTickDirection);
                    }

                    newHistoryItem = new HistoryItemTick
                    {
                        TicksLeft = quote.Time.Ticks,
                        Bid = quote.Bid,
                        BidSize = quote.BidSize,
                        BidTickDirection = bidTickDirection,
                        Ask = quote.Ask,
                        AskSize = quote.AskSize,
                        AskTickDirection = askTickDirection
                    };

                    break;
                }
                case Last last:
                {
                    TickDirection price_TickDirection = TickDirection.None;

                    // A server-supplied direction takes precedence; otherwise the local comparison
                    // needs a previous trade item, and without one the direction stays None.
                    if (serverSideTickDirectionAvailable)
                    {
                        price_TickDirection = last.TickDirection;
                    }
                    else if (lastItem is HistoryItemLast lastHistoryItem)
                    {
                        price_TickDirection = Symbol.DetermineTickDirection(lastHistoryItem.Price, last.Price, lastHistoryItem.TickDirection);
                    }

                    newHistoryItem = new HistoryItemLast
                    {
                        TicksLeft = last.Time.Ticks,
                        Price = last.Price,
                        Volume = last.Size,
                        TickDirection = price_TickDirection,
                        AggressorFlag = last.AggressorFlag
                    };

                    break;
                }
                // Mark items carry no tick direction.
                case Mark mark:
                    newHistoryItem = new HistoryItemMark
                    {
                        TicksLeft = mark.Time.Ticks,
                        Price = mark.Price,
                        Volume = mark.Size
                    };
                    break;
                // Any other message type produces no item and leaves lastItem untouched.
                default:
                    return;
            }

            if (newHistoryItem != null)
            {
                // lastItem is updated before the event is raised, so the next message is compared
                // with this one.
                lastItem = newHistoryItem;

                OnNewHistoryItem(new HistoryEventArgs
                {
                    HistoryItem = newHistoryItem
                });
            }
        }

        public override void Dispose()
        {
            // Drops the seed reference before base cleanup.
            lastItem = null;

            base.Dispose();
        }
    }
}
