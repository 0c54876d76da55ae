/*
 * Keeps one SymbolDayBarUpdater per symbol id and routes work to it. Subscribe creates the updater
 * on first use, asks it for a snapshot bar and raises DayBarUpdated with the result.
 * UpdateOutdated asks again for bars created more than a day ago. The Process methods pass live
 * ticks to the matching updater and return its bar only when the high or low moved. Initialize
 * must run first, because it creates the dictionary that every other method reads.
 */
using System;
using System.Collections.Concurrent;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using PolygonVendor.RestApi;

namespace PolygonVendor
{
	internal class DayBarUpdateManager : IDayBarUpdate
	{
		public Func<string, PolygonSymbol> GetSymbolAction { get; internal set; }
		public string ApiKey { get; internal set; }

		public Action<DayBar> DayBarUpdated;
		/// <summary>
		/// Keyed by symbol id; stays null until Initialize runs.
		/// </summary>
		private protected ConcurrentDictionary<string, SymbolDayBarUpdater> symbolUpdaters;
		private bool isUpdating;

		public virtual void Initialize()
		{
            symbolUpdaters = new ConcurrentDictionary<string, SymbolDayBarUpdater>();
        }

        public void Subscribe(string symbolId, HistoryType historyType)
        {
            // An existing updater is reused, so its history type, API key and lookup stay the ones
            // from the first Subscribe; a repeat call only asks for a new bar.
            if (!symbolUpdaters.TryGetValue(symbolId, out var symbol))
            {
                symbolUpdaters[symbolId] = symbol = new SymbolDayBarUpdater(symbolId) {
	                OHLCUpdateType = historyType,
	                ApiKey = ApiKey,
	                GetSymbolAction = GetSymbolAction
                };
            }

            var dayBar = symbol.RequestDayBar();

            if (dayBar is not null)
	            DayBarUpdated(dayBar);
		}

        public void UpdateOutdated()
        {
            // A call made while the flag is set returns at once without doing any work.
            if (isUpdating)
                return;

            isUpdating = true;

            try
            {
                // The loop runs over a copy, so symbols added during it wait for the next pass.
                var symbols = symbolUpdaters.Values.ToArray();

                foreach (var symbol in symbols)
                {
                    // Example: a stock bar stamped 13:30 yesterday is skipped at 13:30 today
                    // (exactly 1 day) and asked for again at 14:00 (about 1.02 days).
                    if ((Core.Instance.TimeUtils.DateTimeUtcNow - symbol.LastDayBarCreationTime).TotalDays <= 1)
                        continue;

                    DayBar dayBar = symbol.RequestDayBar();

                    if (dayBar is not null)
	                    DayBarUpdated(dayBar);
                }
            }
            finally
            {
                isUpdating = false;
            }
        }

        public DayBar ProcessQuote(Quote quote1)
        {
            // Ticks for symbols that were never subscribed give null.
            if (!symbolUpdaters.TryGetValue(quote1.SymbolId, out var value))
                return null;

            return value.ProcessQuote(quote1);
        }

        public DayBar ProcessLast(Last last)
        {
            if (!symbolUpdaters.TryGetValue(last.SymbolId, out var value))
                return null;

            return value.ProcessLast(last);
        }

        public DayBar ProcessMark(Mark mark)
        {
            if (!symbolUpdaters.TryGetValue(mark.SymbolId, out var value))
                return null;

            return value.ProcessMark(mark);
        }
    }
}
