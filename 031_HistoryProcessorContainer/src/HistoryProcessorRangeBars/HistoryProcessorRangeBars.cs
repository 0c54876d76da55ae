/*
 * Builds range bars: a bar closes once price breaks out more than rangeTicks symbol ticks beyond
 * its opposite extreme. Initialize checks licence rules and then stores the symbol, price source
 * and range. AggregateHistory replays tick history and ProcessQuote handles live messages, and
 * both feed UpdateHistoryBarRange, which owns currentBar. IsResetBar decides when a bar closes and
 * also refreshes ticksLeftToNextBar, which GetTimeToNextBar reports. All price-to-tick conversion
 * goes through the stored Symbol's CalculateTicks and CalculatePrice.
 */
extern alias Core;
using Core::TradingPlatform.BusinessLayer;
using Core::TradingPlatform.BusinessLayer.Integration;
using Core::TradingPlatform.BusinessLayer.Utils.Extensions;
using System;
using System.Collections.Generic;
using a;
using 냭;

namespace HistoryProcessorRangeBars
{
    public class HistoryProcessorRangeBars : HistoryProcessor
	{
        /// <summary>
        /// Bar range in symbol ticks. The constructor sets it to 10 and Initialize replaces it from
        /// the aggregation.
        /// </summary>
        private int rangeTicks;
        private HistoryType historyType;
        private Symbol symbol;
        private HistoryItemBar currentBar;
        /// <summary>
        /// Ticks left before a breakout closes the bar, recomputed on every IsResetBar call.
        /// </summary>
        private int ticksLeftToNextBar;

        public static HistoryAggregation GetInfo()
        {
            return new HistoryAggregationRangeBars(10, HistoryType.Last);
        }

        /// <summary>
        /// Runs once, before the type is first used. The process ends with exit code 0 if either
        /// assembly fails the signature check or the two assemblies differ in product or version.
        /// </summary>
        static HistoryProcessorRangeBars()
        {
            SignatureValidator.Validate(typeof(Core::TradingPlatform.BusinessLayer.Core).Assembly.Location);
            SignatureValidator.Validate(typeof(HistoryProcessorRangeBars).Assembly.Location);
            AssemblyMatchValidator.Validate(typeof(Core::TradingPlatform.BusinessLayer.Core).Assembly, typeof(HistoryProcessorRangeBars).Assembly);
        }

        /// <summary>
        /// Bid, Ask, MidPoint and Tick all subscribe to Quote. GetInfoMessageQuote gives a price
        /// only for Bid, Ask and MidPoint.
        /// </summary>
        public override SubscribeQuoteType? GetSubscribeQuoteType =>
            historyType switch
            {
                HistoryType.Last => SubscribeQuoteType.Last,
                HistoryType.Bid or HistoryType.Ask or HistoryType.MidPoint or HistoryType.Tick => SubscribeQuoteType.Quote,
                HistoryType.MarkPrice => SubscribeQuoteType.Mark,

                _ => null,
            };

        public HistoryProcessorRangeBars()
        {
            rangeTicks = 10;
            IsResetOnDayOpeningAllowed = true;
        }

        #region Overrides

        public override void Initialize(HistoryRequestParameters historyRequestParameters)
        {
            // Takes the first of four licence rule items that exists. If none exists and neither
            // symbol rule allows the symbol, it reports a licence error and throws before the base
            // initialization, leaving every field unset.
            var licenceProPlus = Core::TradingPlatform.BusinessLayer.Core.Instance.Licences.GetLicenceRuleItem(ah.난())
                ?? Core::TradingPlatform.BusinessLayer.Core.Instance.Licences.GetLicenceRuleItem(ah.냣())
                ?? Core::TradingPlatform.BusinessLayer.Core.Instance.Licences.GetLicenceRuleItem(ah.넎())
                ?? Core::TradingPlatform.BusinessLayer.Core.Instance.Licences.GetLicenceRuleItem(ah.냤());
            if (licenceProPlus is null && !Core::TradingPlatform.BusinessLayer.Core.Instance.RulesManager.IsAllowedBySymbol(historyRequestParameters?.Symbol, ah.냤()) && !Core::TradingPlatform.BusinessLayer.Core.Instance.RulesManager.IsAllowedBySymbol(historyRequestParameters?.Symbol, ah.난()))
            {
                Core::TradingPlatform.BusinessLayer.Core.Instance.Licences.OnLicenceCheckError(ah.냡() + historyRequestParameters.Aggregation.Name + ah.낙(), string.Empty);
                throw new ArgumentException(ah.낗());
            }

            base.Initialize(historyRequestParameters);

            if (historyRequestParameters.Aggregation is not HistoryAggregationRangeBars historyAggregation)
                throw new InvalidOperationException($"Unknow aggregation {historyRequestParameters.Aggregation.Name}");

            symbol = historyRequestParameters.Symbol;
            historyType = historyAggregation.HistoryType;
            rangeTicks = historyAggregation.RangeBars;
        }

        public override IList<IHistoryItem> AggregateHistory(HistoryHolder historyHolder)
        {
            if (historyHolder is null)
                throw new ArgumentNullException(nameof(historyHolder));

            if (historyHolder.History == null)
                throw new ArgumentNullException(nameof(historyHolder.History));

            // Only the tick aggregation type is checked here, and the price source comes from
            // historyType.
            if (historyHolder.RequestParameters.Aggregation is not HistoryAggregationTick)
                throw new InvalidOperationException("Incorrect historyAggregation");

            var historyItems = new List<IHistoryItem>();
            // Without a symbol no tick arithmetic is possible, for example before Initialize or
            // after Dispose, so an empty list is returned.
            if (symbol == null || historyHolder.History.Count == 0)
                return historyItems;

            for (int i = 0; i < historyHolder.History.Count; i++)
            {
                var historyItem = historyHolder.History[i];
                // Items whose price source is not handled, such as Tick, are skipped.
                if (GetInfoFromHistoryItem(historyItem, out double price, out double volume, out double quoteAssetVolume, out double openInterest, out double fundingRate))
                {
                    // A non-null result is the bar just opened, and it is the same object that
                    // later ticks keep updating. The list therefore holds every bar of the pass,
                    // including the last unfinished one, each added when it opened.
                    var iHistoryItem = UpdateHistoryBarRange(price, volume, quoteAssetVolume, historyItem.TicksLeft, openInterest, fundingRate);
                    if (iHistoryItem != null)
                        historyItems.Add(iHistoryItem);
                }
            }

            return historyItems;
        }

        public override void ProcessQuote(MessageQuote messageQuote)
        {
            // Messages that do not match the price source, or that carry a NaN price, are ignored.
            // A new bar is announced as a new item, and otherwise currentBar is reported as
            // updated.
            if (GetInfoMessageQuote(messageQuote, out double price, out double volume, out double volumeQuote, out double openInterest) && !double.IsNaN(price))
            {
                var iHistoryItem = UpdateHistoryBarRange(price, volume, volumeQuote, messageQuote.Time.Ticks, openInterest, double.NaN);
                if (iHistoryItem != null)
                    OnNewHistoryItem(new HistoryEventArgs { HistoryItem = iHistoryItem });
                else
                    OnHistoryItemUpdated(new HistoryEventArgs { HistoryItem = currentBar });
            }
        }

        public override string GetTimeToNextBar()
        {
            // For example "4 ticks".
            return $"{ticksLeftToNextBar} ticks";
        }

        public override void Dispose()
        {
            // Clearing the symbol makes any later AggregateHistory return an empty list.
            symbol = null;
            currentBar = null;

            base.Dispose();
        }

        #endregion Overrides

        /// <summary>
        /// Returns the newly opened bar, or null when the tick only extends the open bar. The first
        /// tick and a required reset open a bar directly, without clamping the previous one.
        /// </summary>
        private HistoryItemBar UpdateHistoryBarRange(double price, double volume, double volumeQuote, long ticksLeft, double openInterest, double fundingRate)
        {
            if (currentBar is null || IsResetRequired(currentBar.TicksLeft, ticksLeft))
            {
                currentBar = HistoryItemBarInit(price, volume, volumeQuote, ticksLeft, openInterest, fundingRate);
                return currentBar;
            }

            // On a breakout the closing bar's High or Low, and its Close, are set by
            // CalculatePrice to exactly rangeTicks from the opposite extreme. The breakout tick
            // then opens the next bar at its own price.
            if (IsResetBar(price, currentBar.High, currentBar.Low, out EAggregationDirection aggDir))
            {
                switch (aggDir)
                {
                    case EAggregationDirection.Aggregation_Up:
                        currentBar.High = currentBar.Close = symbol.CalculatePrice(currentBar.Low, rangeTicks);
                        break;
                    case EAggregationDirection.Aggregation_Down:
                        currentBar.Low = currentBar.Close = symbol.CalculatePrice(currentBar.High, rangeTicks * -1);
                        break;
                }
                currentBar = HistoryItemBarInit(price, volume, volumeQuote, ticksLeft, openInterest, fundingRate);
                return currentBar;
            }

            // Open interest and funding rate are overwritten on every tick, including with the NaN
            // funding rate passed for live quotes.
            currentBar.TicksRight = ticksLeft;
            currentBar.High = Math.Max(currentBar.High, price);
            currentBar.Low = Math.Min(currentBar.Low, price);
            currentBar.Close = price;
            currentBar.Volume += volume;
            currentBar.QuoteAssetVolume += volumeQuote;
            currentBar.Ticks++;
            currentBar.OpenInterest = openInterest;
            currentBar.FundingRate = fundingRate;

            return null;
        }

        /// <summary>
        /// Above the high, the span is measured from the low up to the price, and below the low
        /// from the price up to the high. A span equal to rangeTicks stays in the bar, and only a
        /// larger span closes it: with a range of 10, a span of 10 stays and 11 closes.
        /// </summary>
        private bool IsResetBar(double price, double hbHigh, double hbLow, out EAggregationDirection ear)
        {
            ear = EAggregationDirection.None;

            double ticks = 0;
            if (price > hbHigh)
            {
                ear = EAggregationDirection.Aggregation_Up;
                ticks = symbol.CalculateTicks(hbLow, price);
            }
            if (price < hbLow)
            {
                ear = EAggregationDirection.Aggregation_Down;
                ticks = symbol.CalculateTicks(price, hbHigh);
            }

            // Inside the bar the larger of the two distances to the extremes is used, so with a
            // range of 10 and a span of 3 it shows 7.
            if (ticks != 0)
                ticksLeftToNextBar = rangeTicks - (int)ticks;
            else
                ticksLeftToNextBar = rangeTicks - (int)Math.Max(symbol.CalculateTicks(price, hbHigh), symbol.CalculateTicks(hbLow, price));

            return ticks > rangeTicks;
        }

        private HistoryItemBar HistoryItemBarInit(double price, double volume, double volumeQuote, long ticksLeft, double openInterest, double fundingRate)
        {
            return new HistoryItemBar()
            {
                Open = price,
                High = price,
                Low = price,
                Close = price,
                TicksLeft = ticksLeft,
                TicksRight = ticksLeft,
                Ticks = 1,
                Volume = volume,
                QuoteAssetVolume = volumeQuote,
                OpenInterest = openInterest,
                FundingRate = fundingRate
            };
        }

        /// <summary>
        /// Bid takes Low, Ask takes High, MidPoint takes the average of Low and High, Last takes
        /// Close and MarkPrice takes MarkPrice. Volume, quote volume, open interest and funding
        /// rate are read for every item, and any other source returns false.
        /// </summary>
        private bool GetInfoFromHistoryItem(IHistoryItem historyItem, out double price, out double volume, out double quoteAssetVolume, out double openInterest, out double fundingRate)
        {
            price = double.NaN;
            openInterest = historyItem[PriceType.OpenInterest];
            fundingRate = historyItem[PriceType.FundingRate];
            volume = historyItem[PriceType.Volume];
            quoteAssetVolume = historyItem[PriceType.QuoteAssetVolume];

            switch (historyType)
            {
                case HistoryType.Bid:
                    price = historyItem[PriceType.Low];
                    return true;
                case HistoryType.Ask:
                    price = historyItem[PriceType.High];
                    return true;
                case HistoryType.MidPoint:
                    price = (historyItem[PriceType.Low] + historyItem[PriceType.High]) / 2;
                    return true;
                case HistoryType.Last:
                    price = historyItem[PriceType.Close];
                    return true;
                case HistoryType.MarkPrice:
                    price = historyItem[PriceType.MarkPrice];
                    return true;
                default:
                    return false;
            }
        }

        /// <summary>
        /// A message is accepted only when its type matches the price source: Quote for Bid, Ask or
        /// MidPoint, Last for Last, and Mark for MarkPrice. Defaults are zero volume and NaN open
        /// interest, and a Quote with source Tick falls through to false.
        /// </summary>
        private bool GetInfoMessageQuote(MessageQuote messageQuote, out double price, out double volume, out double volumeQuote, out double openInterest)
        {
            price = double.NaN;
            volume = 0;
            volumeQuote = 0;
            openInterest = double.NaN;

            switch (messageQuote.Type)
            {
                case MessageType.Quote:

                    if (historyType == HistoryType.Last || historyType == HistoryType.MarkPrice)
                        return false;

                    if (messageQuote is not Quote quote)
                        return false;

                    switch (historyType)
                    {
                        case HistoryType.Bid:
                            price = quote.Bid;
                            return true;
                        case HistoryType.Ask:
                            price = quote.Ask;
                            return true;
                        case HistoryType.MidPoint:
                            price = (quote.Bid + quote.Ask) / 2;
                            return true;
                    }
                    break;
                case MessageType.Last:
                    if (historyType != HistoryType.Last)
                        return false;

                    if (messageQuote is not Last last)
                        return false;

                    price = last.Price;
                    volume = last.Size;
                    openInterest = last.OpenInterest;
                    volumeQuote = last.QuoteAssetVolume;
                    return true;
                case MessageType.Mark:
                    if (historyType != HistoryType.MarkPrice)
                        return false;

                    if (messageQuote is not Mark mark)
                        return false;

                    price = mark.Price;

                    if (!double.IsNaN(mark.Size))
                        volume = mark.Size;

                    return true;
            }

            return false;
        }
    }
}
