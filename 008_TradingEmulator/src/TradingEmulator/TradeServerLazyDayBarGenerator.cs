/*
 * Tracks one symbol's current day bar, widening its high and low as prices arrive or replacing it
 * from daily history. The constructor copies the seed bar and picks which price drives updates:
 * Last trades when the seed has a Last price, otherwise Bid. UpdateByQuote and UpdateByHistory
 * return the new bar and store it as CurrentDayBar only when something changed; otherwise they
 * return null and keep the old bar.
 */
using TradingPlatform.BusinessLayer;

namespace TradingEmulator
{
    internal class TradeServerLazyDayBarGenerator : IDayBarUpdate
    {
        private DayBar currentDayBar;

        public DayBar CurrentDayBar
        {
            get { return currentDayBar; }
            private set { currentDayBar = value; }
        }

        /// <summary>
        /// Code with internal access can switch this to Ask or Midpoint; any value other than Last,
        /// Ask, Bid or Midpoint makes UpdateByQuote always return null.
        /// </summary>
        private HistoryType ohlcUpdateType;

        internal HistoryType OHLCUpdateType
        {
            get { return ohlcUpdateType; }
            set { ohlcUpdateType = value; }
        }

        public TradeServerLazyDayBarGenerator(DayBar dayBar)
        {
            // A NaN Last is read as no trade seen, so Bid prices drive the high and low instead.
            OHLCUpdateType = double.IsNaN(dayBar.Last) ? HistoryType.Bid : HistoryType.Last;
            // The copy is stamped with the current UTC time, not the seed's time, and Last and
            // Close are not copied.
            CurrentDayBar = new DayBar(dayBar.SymbolId, Core.Instance.TimeUtils.DateTimeUtcNow)
            {
                Open = dayBar.Open,
                High = dayBar.High,
                Low = dayBar.Low,
                PreviousClose = dayBar.PreviousClose,
                Ticks = dayBar.Ticks,
                Trades = dayBar.Trades,
                Volume = dayBar.Volume,
            };
        }

        public DayBar UpdateByQuote(MessageQuote quoteMsg)
        {
            DayBar dayBar = null;
            if (OHLCUpdateType == HistoryType.Last)
            {
                // In Last mode Quote messages are ignored; in the other modes Last messages are
                // ignored.
                if (quoteMsg is Last last)
                {
                    dayBar = TryUpdateHighLowPricesInDayBars(CurrentDayBar, last.Price, last.Time);
                }
            }
            else if (quoteMsg is Quote quote)
            {
                dayBar = OHLCUpdateType switch
                {
                    HistoryType.Ask => TryUpdateHighLowPricesInDayBars(CurrentDayBar, quote.Ask, quote.Time),
                    HistoryType.Bid => TryUpdateHighLowPricesInDayBars(CurrentDayBar, quote.Bid, quote.Time),
                    HistoryType.Midpoint => TryUpdateHighLowPricesInDayBars(CurrentDayBar, (quote.Ask + quote.Bid) / 2, quote.Time),
                    _ => dayBar,
                };
            }


            if (dayBar != null)
            {
                CurrentDayBar = dayBar;
                return dayBar;
            }

            return null;
        }

        public DayBar UpdateByHistory(HistoryHolder holder)
        {
            if (holder.RequestParameters.Aggregation is HistoryAggregationTime aggregation)
            {
                if (aggregation.HistoryType != OHLCUpdateType)
                {
                    return null;
                }

                // Only the final history item is examined, and only if it is a bar.
                if (holder.History.LastOrDefault() is HistoryItemBar lastBar)
                {
                    var now = Core.Instance.TimeUtils.DateTimeUtcNow;


                    // Only a bar whose left time lies within one day of now replaces the current
                    // bar: one that opened 23 hours ago is accepted, one that opened 25 hours ago
                    // is ignored.
                    if (lastBar?.TimeLeft != null
                        && now - lastBar.TimeLeft <= TimeSpan.FromDays(1))
                    {
                        DayBar newBar = new DayBar(this.CurrentDayBar.SymbolId, Core.Instance.TimeUtils.DateTimeUtcNow)
                        {
                            Open = lastBar.Open,
                            High = lastBar.High,
                            Low = lastBar.Low,
                        };

                        if (holder.History.Count > 1)
                        {
                            // The second-to-last item's Close becomes PreviousClose; with a single
                            // item or a non-bar there, PreviousClose keeps its default.
                            if (holder.History[^2] is HistoryItemBar previousClose)
                            {
                                newBar.PreviousClose = previousClose.Close;
                            }
                        }

                        this.CurrentDayBar = newBar;

                        return newBar;
                    }
                }
            }

            return null;
        }

        /// <summary>
        /// The passed bar's High and Low are changed in place before the copy is built, and the
        /// returned copy keeps only Open, High, Low and PreviousClose, dropping Ticks, Trades and
        /// Volume. Example: High 105, Low 95 and price 107 give High 107 and a new bar at
        /// updateTime; price 100 changes nothing and returns null.
        /// </summary>
        private static DayBar TryUpdateHighLowPricesInDayBars(DayBar dayBar, double quoteMsg, DateTime updateTime)
        {
            var update = false;
            // A NaN High or Low means no price has been seen yet, so the first price sets both.
            if (double.IsNaN(dayBar.High)
                || dayBar.High < quoteMsg)
            {
                dayBar.High = quoteMsg;
                update = true;
            }

            if (double.IsNaN(dayBar.Low)
                || dayBar.Low > quoteMsg)
            {
                dayBar.Low = quoteMsg;
                update = true;
            }

            if (update)
            {
                return new DayBar(dayBar.SymbolId, updateTime)
                {
                    Open = dayBar.Open,
                    High = dayBar.High,
                    Low = dayBar.Low,
                    PreviousClose = dayBar.PreviousClose
                };
            }

            return null;
        }
    }
}
