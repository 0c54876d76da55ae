/*
 * Builds the platform messages that OnMessage pushes for streamed level 1 updates: trades, day bar
 * changes and the cached bid and ask. It also holds helpers for '-L2' symbol names and trade
 * condition flags.
 */
using System;
using IQFeedVendor.DerivativeInfoParcer;
using IQFeedVendor.IQFeedApi;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace IQFeedVendor
{
    public sealed partial class IQFeedVendor
    {
        /// <summary>
        /// A trade needs date, time and price. Size and open interest become NaN when missing.
        /// </summary>
        private void PushLast(QuoteMessage quote)
        {
            if (!quote.Date.HasValue || !quote.Time.HasValue || !quote.LastPrice.HasValue)
                return;

            var date = quote.Date.Value + quote.Time.Value;
            date = ((DateTime?)date).ParseStockDateTime().Value;

            var last = new Last(quote.Symbol, quote.LastPrice.Value, quote.LastSize ?? double.NaN, date) { AggressorFlag = GetAggressorFlag(quote) };
            last.OpenInterest = quote.OpenInterest ?? double.NaN;

            PushMessage(last);
        }

        /// <summary>
        /// Pushes a day bar only when at least one of open, high, low, previous close or settlement
        /// is both flagged in UpdatedFields and present. Volume, trades and open interest are then
        /// added when present. For example, an update flagging 'h' with High 12 gives a bar with
        /// High 12 plus the current volume.
        /// </summary>
        private void PushDayBar(QuoteMessage quote)
        {
            var updated = false;
            var dayBar = new DayBar(quote.Symbol, Core.Instance.TimeUtils.DateTimeUtcNow);

            if (quote.UpdatedFields.Contains('o') && quote.Open.HasValue)
            {
                dayBar.Open = quote.Open.Value;
                updated = true;
            }

            if (quote.UpdatedFields.Contains('h') && quote.High.HasValue)
            {
                dayBar.High = quote.High.Value;
                updated = true;
            }

            if (quote.UpdatedFields.Contains('l') && quote.Low.HasValue)
            {
                dayBar.Low = quote.Low.Value;
                updated = true;
            }

            if (quote.UpdatedFields.Contains('c') && quote.PreviousClose.HasValue)
            {
                dayBar.PreviousClose = quote.PreviousClose.Value;
                updated = true;
            }

            if (quote.UpdatedFields.Contains('s') && quote.SettlementPrice.HasValue)
            {
                dayBar.PrevSettlementPrice = quote.SettlementPrice.Value;
                updated = true;
            }

            if (!updated)
                return;

            if (quote.Volume.HasValue)
                dayBar.Volume = (double)quote.Volume.Value;

            if (quote.Trades.HasValue)
                dayBar.Trades = quote.Trades.Value;

            if (quote.OpenInterest.HasValue)
                dayBar.OpenInterest = (double)quote.OpenInterest.Value;

            PushMessage(dayBar);
        }

        /// <summary>
        /// The size is copied together with the price even when null, and the quote built from it
        /// then shows NaN.
        /// </summary>
        private static bool UpdateAsk(QuoteMessage quote, SubscribeInfo symbolInfo)
        {
            if (!quote.Ask.HasValue)
                return false;

            symbolInfo.LastAsk = quote.Ask;
            symbolInfo.LastAskSize = quote.AskSize;
            return true;
        }

        private static bool UpdateBid(QuoteMessage quote, SubscribeInfo symbolInfo)
        {
            if (!quote.Bid.HasValue)
                return false;

            symbolInfo.LastBid = quote.Bid;
            symbolInfo.LastBidSize = quote.BidSize;
            return true;
        }

        /// <summary>
        /// Strips the "-L2" suffix unless the result still ends in "-L2"; in that case the symbol is
        /// returned unchanged.
        /// </summary>
        private static string GetNormalSymbol(string symbol)
        {
            if (!IsUpdateSymbol(symbol))
                return symbol;

            // Drops exactly the three characters of '-L2', so 'ABC-L2' gives 'ABC'.
            var normalSymbol = symbol.Remove(symbol.Length - 3, 3);

            if (IsUpdateSymbol(normalSymbol))
                return symbol;

            return normalSymbol;
        }

        private static bool IsUpdateSymbol(string symbol)
        {
            return symbol.EndsWith("-L2");
        }

        /// <summary>
        /// A missing condition, or any value other than the three listed, gives NotSet.
        /// </summary>
        private static AggressorFlag GetAggressorFlag(QuoteMessage quote)
        {
            if (!quote.TradeCondition.HasValue)
                return AggressorFlag.NotSet;

            return quote.TradeCondition.Value switch
            {
                173 => AggressorFlag.Buy,
                175 => AggressorFlag.Sell,
                183 => AggressorFlag.None,
                _ => AggressorFlag.NotSet
            };
        }
    }
}
