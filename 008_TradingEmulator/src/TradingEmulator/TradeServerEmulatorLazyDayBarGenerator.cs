/*
 * Routes day-bar requests to one TradeServerLazyDayBarGenerator per symbol id, held in a
 * concurrent dictionary. Initialize creates a generator for each supplied bar. For a symbol that
 * was never initialized, the getter and both update methods return null. History reaches a
 * generator only for time aggregation with a one-day period, and the generator then applies its
 * own history-type check.
 */
using System.Collections.Concurrent;
using TradingPlatform.BusinessLayer;

namespace TradingEmulator
{
    public class TradeServerEmulatorLazyDayBarGenerator : IDayBarUpdate
    {
        private readonly ConcurrentDictionary<string, TradeServerLazyDayBarGenerator> dayBars;

        public TradeServerEmulatorLazyDayBarGenerator()
        {
            this.dayBars = new ConcurrentDictionary<string, TradeServerLazyDayBarGenerator>();
        }

        /// <summary>
        /// Calling this again replaces the generators for repeated symbol ids, losing the bars they
        /// built up, and keeps all others.
        /// </summary>
        public void Initialize(IEnumerable<DayBar> dayBars)
        {
            foreach (DayBar bar in dayBars)
            {
                this.dayBars[bar.SymbolId] = new TradeServerLazyDayBarGenerator(bar);
            }
        }

        public DayBar GetDayBar(string symbolId)
        {
            if (this.dayBars.TryGetValue(symbolId, out var barGenerator))
            {
                return barGenerator.CurrentDayBar;
            }

            return null;
        }

        public DayBar UpdateByQuote(MessageQuote quoteMsg)
        {
            if (this.dayBars.TryGetValue(quoteMsg.SymbolId, out var barGenerator))
            {
                return barGenerator.UpdateByQuote(quoteMsg);
            }

            return null;
        }

        public DayBar UpdateByHistory(HistoryHolder holder)
        {
            // Non-time aggregations fall through to null.
            if (holder.RequestParameters.Aggregation is HistoryAggregationTime aggregation)
            {
                if (aggregation.Period != Period.DAY1)
                {
                    return null;
                }

                if (this.dayBars.TryGetValue(holder.RequestParameters.SymbolId, out var barGenerator))
                {
                    return barGenerator.UpdateByHistory(holder);
                }
            }

            return null;
        }


    }
}
