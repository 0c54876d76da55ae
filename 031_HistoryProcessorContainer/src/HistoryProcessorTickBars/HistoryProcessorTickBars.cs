/*
 * Builds tick bars, each holding a fixed number of ticks, from stored history and live messages.
 * Initialize reads the bar size, minimum volume, history type and whether session changes force a
 * new bar. AggregateHistory either builds bars from stored single ticks, passes through stored
 * bars of the same size, or merges smaller stored bars into larger ones, and each of these paths
 * can leave currentBar pointing at a bar still being filled. ProcessQuote then feeds live prices
 * through Filter, which extends currentBar or starts a new one, and raises a new-item or updated
 * event to match.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using TradingPlatform.BusinessLayer;

namespace HistoryProcessorTickBars
{
    public sealed class HistoryProcessorTickBars : HistoryProcessor
    {
        /// <summary>
        /// Default aggregation: one trade per bar, with the minimum-volume filter allowed.
        /// </summary>
        public static HistoryAggregation GetInfo()
        {
            return new HistoryAggregationTickBars(1, HistoryType.Last) { AllowMinVolumeFilter = true };
        }

        /// <summary>
        /// Ticks per bar; 1 until Initialize replaces it.
        /// </summary>
        private int ticksCount;
        /// <summary>
        /// Ticks with volume below this are skipped; 0 lets every tick through, including quotes,
        /// whose volume is always 0 here.
        /// </summary>
        private double minVolume;

        private HistoryType historyType;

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
        static HistoryProcessorTickBars()
        {
            Integrity.AssemblySignatureCheck.Verify(typeof(TradingPlatform.BusinessLayer.Core).Assembly.Location);
            Integrity.AssemblySignatureCheck.Verify(typeof(HistoryProcessorTickBars).Assembly.Location);
            Integrity.AssemblyIdentityCheck.Verify(typeof(TradingPlatform.BusinessLayer.Core).Assembly, typeof(HistoryProcessorTickBars).Assembly);
        }

        public HistoryProcessorTickBars()
        {
            ticksCount = 1;
            minVolume = 0;
            IsResetOnDayOpeningAllowed = true;
        }

        private bool isSessionResetRequired;

        public override void Initialize(HistoryRequestParameters historyRequestParameters)
        {
            base.Initialize(historyRequestParameters);

            if (historyRequestParameters.Aggregation is not HistoryAggregationTickBars historyAggregationTickBars)
            {
                throw new InvalidOperationException("Invalid history aggregation info: " + historyRequestParameters.Aggregation.Name);
            }

            historyType = historyAggregationTickBars.HistoryType;
            ticksCount = historyAggregationTickBars.TicksCount;
            minVolume = historyAggregationTickBars.MinVolume;
            // True unless the request asks for new bars on session boundaries and the symbol's
            // metadata lists the session-boundary aggregation; with no symbol or metadata the
            // Contains result is not true, so the flag is true.
            isSessionResetRequired = historyRequestParameters.NewBarOnSessionBoundaryType != NewBarOnSessionBoundaryType.SessionBoundary || historyRequestParameters.Symbol?.HistoryMetadata?.AllowedAggregations.Contains(HistoryMetadataConstants.SessionBoundaryAggregation) != true;
        }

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

            HistoryAggregation aggregation = historyHolder.RequestParameters.Aggregation;

            switch (aggregation)
            {
                // Single stored ticks are grouped into bars from scratch.
                case HistoryAggregationTick:
                    return AggregateHistoryAsTickBars(historyHolder.History, historyHolder.RequestParameters.CancellationToken);
                case HistoryAggregationTickBars historyAggregationTickBars:
                {
                    // Stored bars can only be merged upward, so a stored size larger than the
                    // target is rejected; for example, stored 10-tick bars cannot give 5-tick
                    // bars.
                    if (ticksCount < historyAggregationTickBars.TicksCount)
                    {
                        throw new InvalidOperationException($"{historyAggregationTickBars.Name} has to have CustomTickBarsCount {historyAggregationTickBars.TicksCount} or higher");
                    }

                    // Same size: the stored bars are returned as they are.
                    if (ticksCount == historyAggregationTickBars.TicksCount)
                    {
                        // Missing right borders are closed just before the next bar starts: a bar
                        // followed by one starting at tick 1000 gets TicksRight 999. The final bar
                        // has no successor and keeps its value.
                        for (int i = 0; i < historyHolder.History.Count - 1; i++)
                        {
                            if (historyHolder.History[i].TicksRight == 0)
                            {
                                historyHolder.History[i].TicksRight = historyHolder.History[i + 1].TicksLeft - 1;
                            }
                        }

                        // updating last bar
                        if (historyHolder.History.LastOrDefault() is HistoryItemBar lastHistoryItemBar && lastHistoryItemBar.Ticks != ticksCount)
                        {
                            // An unfinished last bar becomes currentBar, so live ticks keep
                            // filling it; a full last bar leaves currentBar as it was.
                            currentBar = lastHistoryItemBar;
                        }

                        return historyHolder.History;
                    }

                    // Smaller stored bars are merged, for example 5-tick bars into 10-tick bars.
                    return RegroupTickBars(historyHolder.History, historyHolder.RequestParameters.CancellationToken);
                }
            }

            // Any other aggregation type is rejected.
            throw new InvalidOperationException(historyHolder.RequestParameters.Aggregation.Name + " history aggregation is not supported for this method");
        }

        /// <summary>
        /// The bar being filled, shared by the history builders, Filter and ProcessQuote. Bars
        /// already returned or sent in events are the same objects, so later ticks change them in
        /// place.
        /// </summary>
        private HistoryItemBar currentBar;

        public override void ProcessQuote(MessageQuote messageQuote)
        {
            // A message with the same time as the bar's right border counts as already covered and
            // is dropped too.
            if (currentBar != null && currentBar.TicksRight >= messageQuote.Time.Ticks)
            {
                // we have to receive first quote that is newer than last bar's right border
                return;
            }

            // NaN open interest and zero volume are the defaults for messages that carry neither;
            // Filter only overwrites open interest with a value that is not NaN.
            double price = double.NaN;
            double volume = 0;

            double openInterest = double.NaN;
            double quoteAssetVolume = 0;

            switch (messageQuote)
            {
                case Quote quote:
                {
                    // The history type picks which side of the quote becomes the price; types
                    // served by other message kinds drop the quote.
                    switch (historyType)
                    {
                        case HistoryType.Bid:
                            price = quote.Bid;
                            break;
                        case HistoryType.Ask:
                            price = quote.Ask;
                            break;
                        case HistoryType.BidAsk:
                        // Bid-ask and midpoint both use the mid price: bid 10 and ask 12 give 11.
                        case HistoryType.Midpoint:
                            price = (quote.Bid + quote.Ask) / 2;
                            break;
                        default:
                            return;
                    }

                    break;
                }
                case Last last:
                {
                    // Trades only count when the bars are trade-based; they also supply size, open
                    // interest and quote asset volume.
                    if (historyType != HistoryType.Last)
                    {
                        return;
                    }

                    price = last.Price;
                    volume = last.Size;
                    openInterest = last.OpenInterest;
                    quoteAssetVolume = last.QuoteAssetVolume;
                    break;
                }
                case Mark mark:
                {
                    if (historyType != HistoryType.Mark)
                    {
                        return;
                    }

                    price = mark.Price;
                    // A NaN mark size would turn the bar's volume sum into NaN, so volume stays 0
                    // instead.
                    if (!double.IsNaN(mark.Size))
                    {
                        volume = mark.Size;
                    }

                    break;
                }
                default:
                    return;
            }

            // Ticks below the minimum volume are dropped before they touch currentBar.
            if (volume >= minVolume)
            {
                // Filter returns true when it started a new bar, which is announced as a new item;
                // otherwise the extended bar is sent as an update.
                if (Filter(messageQuote.Time.Ticks, price, volume, quoteAssetVolume, openInterest, double.NaN))
                {
                    OnNewHistoryItem(new HistoryEventArgs
                    {
                        HistoryItem = currentBar
                    });
                }
                else
                {
                    OnHistoryItemUpdated(new HistoryEventArgs
                    {
                        HistoryItem = currentBar
                    });
                }
            }
        }

        /// <summary>
        /// Reports the ticks still needed as text: with 10 ticks per bar and 7 in the current bar
        /// it returns 3T; null before any bar exists.
        /// </summary>
        public override string GetTimeToNextBar()
        {
            return currentBar == null ? null : $"{ticksCount - currentBar.Ticks}T";
        }

        public override void Dispose()
        {
            // Drops the in-progress bar before base cleanup.
            currentBar = null;

            base.Dispose();
        }

        /// <summary>
        /// Builds bars from single stored items through the same Filter as live data. Each bar is
        /// added to the result when Filter starts it, and later ticks grow that same object, so the
        /// result ends with the unfinished bar, which also stays in currentBar for live data.
        /// Cancellation returns the bars built so far.
        /// </summary>
        private IList<IHistoryItem> AggregateHistoryAsTickBars(IList<IHistoryItem> history, CancellationToken cancellationToken)
        {
            var result = new List<IHistoryItem>();

            foreach (IHistoryItem item in history)
            {
                if (cancellationToken.IsCancellationRequested)
                {
                    return result;
                }

                double item_Price = double.NaN;
                double item_OpenInterest = double.NaN;
                double item_FundingRate = double.NaN;
                double item_Volume = 0;

                double item_QuoteAssetVolume = 0;

                // History types with no matching case skip the item.
                switch (historyType)
                {
                    case HistoryType.Bid:
                        item_Price = item[PriceType.Bid];
                        break;
                    case HistoryType.Ask:
                        item_Price = item[PriceType.Ask];
                        break;
                    case HistoryType.BidAsk:
                    case HistoryType.Midpoint:
                        item_Price = (item[PriceType.Bid] + item[PriceType.Ask]) / 2;
                        break;
                    case HistoryType.Last:
                    {
                        item_Price = item[PriceType.Last];
                        item_Volume = item[PriceType.Volume];
                        item_OpenInterest = item[PriceType.OpenInterest];
                        item_FundingRate = item[PriceType.FundingRate];
                        item_QuoteAssetVolume = item[PriceType.QuoteAssetVolume];
                        break;
                    }
                    case HistoryType.Mark:
                        item_Price = item[PriceType.Mark];
                        item_Volume = item[PriceType.Volume];
                        break;
                    default:
                        continue;
                }

                // Volume is checked first, so a skipped tick neither starts nor extends a bar.
                if (item_Volume >= minVolume && Filter(item.TicksLeft, item_Price, item_Volume, item_QuoteAssetVolume, item_OpenInterest, item_FundingRate))
                {
                    result.Add(currentBar);
                }
            }

            return result;
        }

        /// <summary>
        /// Merges stored bars in order; a bar is emitted once its tick sum reaches or passes the
        /// target, and the unfinished remainder is appended at the end.
        /// </summary>
        private IList<IHistoryItem> RegroupTickBars(IList<IHistoryItem> history, CancellationToken cancellationToken)
        {
            var result = new List<IHistoryItem>();

            foreach (var item in history)
            {
                if (cancellationToken.IsCancellationRequested)
                {
                    return result;
                }

                // A new group starts as a copy of the stored bar's values, so the stored item
                // itself is never changed.
                if (currentBar == null)
                {
                    currentBar = new HistoryItemBar
                    {
                        TicksLeft = item.TicksLeft,
                        TicksRight = item.TicksRight,
                        Open = item[PriceType.Open],
                        High = item[PriceType.High],
                        Low = item[PriceType.Low],
                        Close = item[PriceType.Close],
                        Volume = item[PriceType.Volume],
                        QuoteAssetVolume = item[PriceType.QuoteAssetVolume],
                        Ticks = (long)item[PriceType.Ticks],
                        OpenInterest = item[PriceType.OpenInterest],
                        FundingRate = item[PriceType.FundingRate]
                    };
                }
                else
                {
                    // Later bars widen the group: right border and high take the maximum, low the
                    // minimum, close comes from the latest bar, and volume, quote asset volume and
                    // tick counts add up.
                    currentBar.TicksRight = Math.Max(currentBar.TicksRight, item.TicksRight);
                    currentBar.High = Math.Max(currentBar.High, item[PriceType.High]);
                    currentBar.Low = Math.Min(currentBar.Low, item[PriceType.Low]);
                    currentBar.Close = item[PriceType.Close];
                    currentBar.Volume += item[PriceType.Volume];
                    currentBar.QuoteAssetVolume += item[PriceType.QuoteAssetVolume];
                    currentBar.Ticks += (long)item[PriceType.Ticks];

                    // Open interest and funding rate keep the latest value that is not NaN.
                    double openInterest = item[PriceType.OpenInterest];
                    if (!double.IsNaN(openInterest))
                    {
                        currentBar.OpenInterest = openInterest;
                    }

                    double fundingRate = item[PriceType.FundingRate];
                    if (!double.IsNaN(fundingRate))
                    {
                        currentBar.FundingRate = fundingRate;
                    }
                }

                // The bar closes once summed ticks reach or pass the target, for example 4+4
                // toward 6 closes at 8.
                if (currentBar.Ticks >= ticksCount)
                {
                    result.Add(currentBar);
                    currentBar = null;
                }
            }

            // The remainder also stays in currentBar, so live ticks continue filling it.
            if (currentBar != null)
            {
                result.Add(currentBar);
            }

            return result;
        }

        /// <summary>
        /// Feeds one tick into currentBar and returns true only when it started a new bar. A new
        /// bar begins when none exists, when the session check reports a reset between the bar's
        /// start and this tick, or when the bar already holds exactly ticksCount ticks. Example
        /// with 3 ticks per bar: ticks a, b and c bring Ticks to 1, 2 and 3, and d opens the next
        /// bar.
        /// </summary>
        private bool Filter(long ticksLeft, double price, double volume, double quoteAssetVolume, double openInterest, double fundingRate)
        {
            if (currentBar == null)
            {
                NewBar(ticksLeft, price, volume, quoteAssetVolume, openInterest, fundingRate);
                return true;
            }

            if (isSessionResetRequired && IsResetRequired(currentBar.TicksLeft, ticksLeft))
            {
                NewBar(ticksLeft, price, volume, quoteAssetVolume, openInterest, fundingRate);
                return true;
            }

            if (currentBar.Ticks == ticksCount) // it's required to create new bar if current was last one
            {
                NewBar(ticksLeft, price, volume, quoteAssetVolume, openInterest, fundingRate);
                return true;
            }

            // TicksRight only moves forward, so an out-of-order tick does not shrink the bar.
            currentBar.TicksRight = Math.Max(currentBar.TicksRight, ticksLeft);

            currentBar.High = Math.Max(currentBar.High, price);
            currentBar.Low = Math.Min(currentBar.Low, price);
            currentBar.Close = price;
            currentBar.Volume += volume;
            currentBar.QuoteAssetVolume += quoteAssetVolume;
            // Each accepted tick counts once, whatever its volume.
            currentBar.Ticks++;

            if (!double.IsNaN(openInterest))
            {
                currentBar.OpenInterest = openInterest;
            }

            if (!double.IsNaN(fundingRate))
            {
                currentBar.FundingRate = fundingRate;
            }

            return false;
        }

        /// <summary>
        /// A fresh bar spans just this tick: all four prices equal the tick price and Ticks is 1.
        /// Unlike Filter, it stores a NaN open interest or funding rate as is.
        /// </summary>
        private void NewBar(long ticksLeft, double price, double volume, double quoteAssetVolume, double openInterest, double fundingRate)
        {
            currentBar = new HistoryItemBar
            {
                TicksLeft = ticksLeft,
                TicksRight = ticksLeft,
                Open = price,
                High = price,
                Low = price,
                Close = price,
                Volume = volume,
                QuoteAssetVolume = quoteAssetVolume,
                Ticks = 1,
                OpenInterest = openInterest,
                FundingRate = fundingRate
            };
        }
    }
}
