/*
 * Builds bars that close after a set number of price changes, from stored tick history and from
 * live quotes. Initialize fixes the target count and the price source, which must be Last or
 * MarkPrice. AggregateHistory replays history through the five-argument UpdateIHistoryItem, and
 * ProcessQuote sends live Last, Mark or Quote messages through the four-argument overload, which
 * also raises new-item and updated-item events. Both paths share currentBar and
 * priceChangesCounter, so a live quote continues the bar that history left open. A bar also closes
 * when IsResetRequired reports a reset between the bar's start and the incoming tick.
 */
extern alias Core;

using Core::TradingPlatform.BusinessLayer;
using System;
using System.Collections.Generic;
using a;
using 냭;

namespace HistoryProcessorPriceChangesCountBars
{
    public sealed class HistoryProcessorPriceChangesCountBars : HistoryProcessor
	{
        /// <summary>
        /// Target number of price changes per bar, copied from the aggregation in Initialize.
        /// </summary>
        private int priceChangesCount;
        private HistoryType historyType;
        /// <summary>
        /// Price changes counted in the open bar. It restarts at 1 whenever a bar opens, so the
        /// opening price counts as the first change.
        /// </summary>
        private int priceChangesCounter;
        /// <summary>
        /// Bar still taking ticks. It is null before the first tick and after Dispose, and that
        /// null state drives both the new-bar event and the addCompletedBars flag.
        /// </summary>
        private HistoryItemBar currentBar;

        /// <summary>
        /// Default aggregation of 100 price changes on Last prices.
        /// </summary>
        public static HistoryAggregation GetInfo()
        {
            return new HistoryAggregationPriceChangesCountBars(100, HistoryType.Last);
        }

        /// <summary>
        /// Runs once, before the type is first used, and passes the platform core assembly and this
        /// assembly to the validators in the Extensions namespace.
        /// </summary>
        static HistoryProcessorPriceChangesCountBars()
        {
            Extensions.SignatureValidator.EnsureValidSignature(typeof(Core::TradingPlatform.BusinessLayer.Core).Assembly.Location);
            Extensions.SignatureValidator.EnsureValidSignature(typeof(HistoryProcessorPriceChangesCountBars).Assembly.Location);
            Extensions.AssemblyIdentityGuard.EnsureSameIdentity(typeof(Core::TradingPlatform.BusinessLayer.Core).Assembly, typeof(HistoryProcessorPriceChangesCountBars).Assembly);
        }

        /// <summary>
        /// Bid and Ask both subscribe to Quote, and ProcessQuote then picks the side from
        /// historyType.
        /// </summary>
        public override SubscribeQuoteType? GetSubscribeQuoteType =>
            historyType switch
            {
                HistoryType.Last => SubscribeQuoteType.Last,
                HistoryType.MarkPrice => SubscribeQuoteType.Mark,
                HistoryType.Bid => SubscribeQuoteType.Quote,
                HistoryType.Ask => SubscribeQuoteType.Quote,

                _ => null,
            };

        public HistoryProcessorPriceChangesCountBars()
        {
            IsResetOnDayOpeningAllowed = true;
        }

        #region Overrides

        /// <summary>
        /// The base initialization runs first. Afterwards only a price-changes aggregation on Last
        /// or MarkPrice is accepted, and anything else throws, so historyType is Last or MarkPrice
        /// after a successful call.
        /// </summary>
        public override void Initialize(HistoryRequestParameters historyRequestParameters)
		{
			base.Initialize(historyRequestParameters);

            if (historyRequestParameters.Aggregation is not HistoryAggregationPriceChangesCountBars historyAggregation)
                throw new InvalidOperationException($"Unknow aggregation {historyRequestParameters.Aggregation.Name}");

            if (historyAggregation.HistoryType != HistoryType.Last && historyAggregation.HistoryType != HistoryType.MarkPrice)
                throw new InvalidOperationException($"{historyAggregation.Name} is not supported for HistoryType {historyAggregation.HistoryType}");

            priceChangesCount = historyAggregation.PriceChangesCount;
            historyType = historyAggregation.HistoryType;
        }

        public override IList<IHistoryItem> AggregateHistory(HistoryHolder historyHolder)
        {
            if (historyHolder is null)
                throw new ArgumentNullException(nameof(historyHolder));

            if (historyHolder.History == null)
                throw new ArgumentNullException(nameof(historyHolder.History));
                       
            // The source history must be tick-aggregated with the same HistoryType as this
            // processor, and the later checks hold it to Last or MarkPrice as well.
            if (historyHolder.RequestParameters.Aggregation is not HistoryAggregationTick historyAggregation)
                throw new InvalidOperationException("Incorrect historyAggregation");

            if (historyType is HistoryType.Bid or HistoryType.Ask)
            {
                if (historyAggregation.HistoryType != HistoryType.Tick)
                    throw new InvalidOperationException($"Incompatible of HistoryType. Aggregation is not supported for HistoryType {historyAggregation.HistoryType}");
            }
            else if (historyAggregation.HistoryType != historyType)
                throw new InvalidOperationException($"Incompatible of HistoryType. Aggregation is not supported for HistoryType {historyAggregation.HistoryType}");

            if (historyAggregation.HistoryType is not HistoryType.Last and not HistoryType.MarkPrice)
                throw new InvalidOperationException($"Incompatible of HistoryType. Aggregation is not supported for HistoryType {historyAggregation.HistoryType}");

            var historyItems = new List<IHistoryItem>();
            // When a bar was already open before this call, from an earlier batch or from live
            // quotes, the first bar closed here is that open bar, so it is dropped once and the
            // flag then turns true. When currentBar is null, the first tick opens a bar and
            // returns null, and every later completed bar is returned.
            bool addCompletedBars = currentBar == null;
           
            foreach (var historyItem in historyHolder.History)
            {
                // On cancellation the bars collected so far are returned without the open bar.
                if (historyHolder.RequestParameters.CancellationToken.IsCancellationRequested)
                    return historyItems;

                double close = historyItem[PriceType.Close];
                double volume = historyItem[PriceType.Volume];
                double openInterest = historyItem[PriceType.OpenInterest];
                double fundingRate = historyItem[PriceType.FundingRate];

                // Gives the bar just closed, or null while the tick extends the open bar or opens
                // the first one.
                IHistoryItem? historyItemBar = UpdateIHistoryItem(historyItem.TicksLeft, close, volume, openInterest, fundingRate);

                if (historyItemBar != null)
                {
                    if (addCompletedBars)
                        historyItems.Add(historyItemBar);
                    else
                        addCompletedBars = true;
                }
            }

            // The unfinished bar is appended last. It is left out when a bar that was already open
            // never closed during this call, because addCompletedBars is still false then.
            if (currentBar != null && addCompletedBars)
                historyItems.Add(currentBar);

            return historyItems;
        }

        /// <summary>
        /// Each live message is reduced to price, size and open interest. Mark has no open
        /// interest, so NaN is passed. Quote passes the bid or ask by historyType with NaN size,
        /// and does nothing for other types. DayBar is ignored, and any other message type throws.
        /// </summary>
        public override void ProcessQuote(MessageQuote messageQuote)
        {
            switch (messageQuote)
            {
                case Last last:
                    UpdateIHistoryItem(messageQuote.Time.Ticks, last.Price, last.Size, last.OpenInterest);
                    break;
                case Mark mark:
                    UpdateIHistoryItem(messageQuote.Time.Ticks, mark.Price, mark.Size, double.NaN);
                    break;
                case Quote quote:
                    switch (historyType)
                    {
                        case HistoryType.Bid:
                            UpdateIHistoryItem(messageQuote.Time.Ticks, quote.Bid, double.NaN, double.NaN);
                            break;
                        case HistoryType.Ask:
                            UpdateIHistoryItem(messageQuote.Time.Ticks, quote.Ask, double.NaN, double.NaN);
                            break;
                    }
                    break;

                case DayBar:
                   break;
                default:
                    throw new ArgumentNullException("messageQuote");
            }
        }

        public override string GetTimeToNextBar()
        {
            // Returns the target minus the counter, so a count of 100 with the counter at 40 gives
            // 60. Returns null while no bar is open.
            return currentBar is null ? null : (priceChangesCount - priceChangesCounter).ToString(ah.냪());
        }

        public override void Dispose()
        {
            // With no open bar left, a later AggregateHistory starts fresh and returns every
            // completed bar.
            currentBar = null;

            base.Dispose();
        }

        #endregion Overrides

        //Price, Volume, OpenInterest, FundingRate
        private void UpdateIHistoryItem(long ticksLeft, double price, double size, double openInterest)
        {
            // Records whether a bar existed before this tick. If the tick opened the very first
            // bar, that bar is announced as new rather than updated.
            bool isEmpty = currentBar == null;

            // Passes NaN for the funding rate. A non-null result is the bar this tick closed, and
            // currentBar is by then the bar the tick opened.
            IHistoryItem historyItemLast = UpdateIHistoryItem(ticksLeft, price, size, openInterest, double.NaN);

            if (historyItemLast != null) //update last existing item
            {
                // The closed bar gets a final update event, and then the bar opened by this tick
                // is announced as new.
                OnHistoryItemUpdated(new HistoryEventArgs { HistoryItem = historyItemLast });

                if (currentBar != null)
                    OnNewHistoryItem(new HistoryEventArgs { HistoryItem = currentBar });
            }
            else if (isEmpty)
                OnNewHistoryItem(new HistoryEventArgs { HistoryItem = currentBar });

            else
                OnHistoryItemUpdated(new HistoryEventArgs { HistoryItem = currentBar });
        }

        /// <summary>
        /// Returns the closed bar or null. The reset check comes before change counting, so a reset
        /// closes the bar whatever the counter. In both closing cases the incoming tick opens the
        /// next bar instead of joining the old one.
        /// </summary>
        private IHistoryItem? UpdateIHistoryItem(long ticksLeft, double price, double size, double openInterest, double fundingRate)
        {
            IHistoryItem historyBar = null;

            if (currentBar == null)
            {
                HistoryItemBarInit(ticksLeft, price, size, openInterest, fundingRate);
                return null;
            }

            if (IsResetRequired(currentBar.TicksLeft, ticksLeft))
            {
                historyBar = currentBar;
                HistoryItemBarInit(ticksLeft, price, size, openInterest, fundingRate);
                return historyBar;
            }

            // A change is any difference from the previous close larger than double.Epsilon. A
            // repeated price is not counted but still updates the bar below.
            if (Math.Abs(price - currentBar.Close) > double.Epsilon)
                priceChangesCounter++;

            // Trace with a count of 3: the bar opens at counter 1, and two changed ticks raise it
            // to 2 and 3 and join the bar. The next changed tick makes it 4, which is more than 3,
            // so the bar closes and that tick opens the next one.
            if (priceChangesCounter > priceChangesCount)
            {
                historyBar = currentBar;
                HistoryItemBarInit(ticksLeft, price, size, openInterest, fundingRate);
                return historyBar;
            }

            // Math.Max keeps the end time from moving backwards when a tick arrives with an
            // earlier time.
            currentBar.TicksRight = Math.Max(currentBar.TicksRight, ticksLeft);
            currentBar.High = Math.Max(currentBar.High, price);
            currentBar.Low = Math.Min(currentBar.Low, price);
            currentBar.Close = price;
            currentBar.Volume += size;
            currentBar.Ticks++;

            // A NaN, as live Mark and Quote messages pass for open interest, keeps the last known
            // value rather than overwriting it.
            if (!double.IsNaN(openInterest))
                currentBar.OpenInterest = openInterest;

            if (!double.IsNaN(fundingRate))
                currentBar.FundingRate = fundingRate;

            return null;
        }

        private void HistoryItemBarInit(long ticksLeft, double price, double size, double openInterest, double fundingRate)
        {
            // TicksRight is set one tick past TicksLeft, so a new bar never has zero width.
            priceChangesCounter = 1;
            currentBar = new HistoryItemBar
            {
                TicksLeft = ticksLeft,
                TicksRight = ticksLeft + 1,
                Open = price,
                High = price,
                Low = price,
                Close = price,
                Volume = size,
                Ticks = 1,
                OpenInterest = openInterest,
                FundingRate = fundingRate
            };
        }
	}
}
