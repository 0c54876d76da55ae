/*
 * Converts a platform history item into a CandleData record holding one price plus high, low,
 * volume and related figures, so the points-and-figures processor can treat bars, quote ticks and
 * trades alike. Bars supply their close and their full statistics. Quote ticks supply the bid or
 * the ask with its size. Trades supply the trade price. Any other item type yields false.
 */
using TradingPlatform.BusinessLayer;

namespace Common
{
    internal static class HistoryItemExtensions
    {
        public static bool TryGetPriceData(this IHistoryItem item, Symbol symbol, HistoryType historyType, out HistoryProcessorContainer.Data.CandleData priceData)
        {
            // Time borders are set before the type checks, so priceData carries the item's span
            // even when false is returned.
            priceData = new HistoryProcessorContainer.Data.CandleData
            {
                TicksLeft = item.TicksLeft,
                TicksRight = item.TicksRight
            };

            // For a bar, Price is the close, while High and Low keep the bar's own range.
            if (item is HistoryItemBar bar)
            {
                priceData.Price = bar.Close;
                priceData.High = bar.High;
                priceData.Low = bar.Low;
                priceData.Volume = bar.Volume;
                priceData.QuoteAssetVolume = bar.QuoteAssetVolume;
                priceData.Ticks = bar.Ticks;
                priceData.OpenInterest = bar.OpenInterest;
                priceData.FundingRate = bar.FundingRate;

                return true;
            }
            else if (item is HistoryItemTick tick)
            {
                // Any history type other than Bid, including Ask and Last, reads the ask side of
                // the quote.
                if (historyType == HistoryType.Bid)
                {
                    priceData.Price = priceData.High = priceData.Low = tick.Bid;
                    priceData.Volume = tick.BidSize;
                }
                else
                {
                    priceData.Price = priceData.High = priceData.Low = tick.Ask;
                    priceData.Volume = tick.AskSize;
                }

                // A single quote or trade counts as one tick, so summed Ticks on a column equals
                // the number of such items.
                priceData.Ticks = 1;

                return true;
            }
            else if (item is HistoryItemLast last)
            {
                priceData.Price = priceData.High = priceData.Low = last.Price;
                priceData.Volume = last.Volume;
                priceData.QuoteAssetVolume = last.QuoteAssetVolume;
                priceData.Ticks = 1;
                priceData.OpenInterest = last.OpenInterest;
                priceData.FundingRate = last.FundingRate;

                return true;
            }

            return false;
        }
    }

}
