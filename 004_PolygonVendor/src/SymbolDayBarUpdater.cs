/*
 * Holds the current day bar for one symbol. RequestDayBar builds a new bar from a REST snapshot,
 * with a separate branch for stocks and for crypto, and stamps LastDayBarCreationTime, which the
 * manager reads to decide when to refresh. Between requests, ProcessQuote, ProcessLast and
 * ProcessMark widen that bar's High and Low from live ticks, chosen by OHLCUpdateType, and return
 * the bar only when it changed. GetSymbolAction and ApiKey must be set before RequestDayBar can
 * fetch anything.
 */
using System;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using PolygonVendor.RestApi;

namespace PolygonVendor
{
    class SymbolDayBarUpdater : IDayBarUpdate
    {
        internal string SymbolId => LastDayBar?.SymbolId;
        internal DayBar LastDayBar { get; private set; }

        internal SymbolDayBarUpdater(string symbolId)
        {
            // Seed bar so SymbolId resolves before the first request. SymbolId comes from
            // LastDayBar, so it keeps its value if a request fails.
            LastDayBar = new DayBar(symbolId, Core.Instance.TimeUtils.DateTimeUtcNow);
        }

        internal DayBar RequestDayBar()
        {
            DayBar dayBar = null;
            try
            {
                // An unset lookup or an unknown symbol returns null and keeps the previous bar.
                PolygonSymbol symbol = GetSymbolAction?.Invoke(SymbolId);
                if (symbol == null) return null;

                // Markets other than stocks and crypto leave dayBar null, so both the previous bar
                // and its creation time stay unchanged.
                if (symbol.Market == StringTable.StocksMarket())
                {
                        SnapshotResponse snapshotTicker = RestClient.GetTickerSnapshot(ApiKey, symbol.Ticker);
                        if (snapshotTicker is null) return null;
                        // These early returns skip the update at the end, so a failed or non-OK
                        // snapshot keeps the previous bar.
                        if (snapshotTicker.Status != StringTable.OkStatus()) return null;

                        dayBar = new DayBar(symbol.Ticker, Core.Instance.TimeUtils.DateTimeUtcNow);
                        FillFromSnapshot(dayBar, snapshotTicker);
                        dayBar.Ask = snapshotTicker.SnapshotData.LastQuote.AskPrice;
                        dayBar.AskSize = snapshotTicker.SnapshotData.LastQuote.AskSize;
                        dayBar.Bid = snapshotTicker.SnapshotData.LastQuote.BidPrice;
                        dayBar.BidSize = snapshotTicker.SnapshotData.LastQuote.BidSize;

                        // Stock bars are stamped 13:30 UTC today. When the day has no open and no
                        // close yet, they are stamped 13:30 yesterday instead. Example: at 08:00
                        // the bar is dated yesterday 13:30, so the manager refreshes it only after
                        // 13:30 today.
                        DateTime startTime = Core.Instance.TimeUtils.DateTimeUtcNow.Date + new TimeSpan(13, 30, 0);

                        SnapshotBar day = snapshotTicker.SnapshotData.Day;
                        if (day.Open == 0 && day.Close == 0)
                            startTime = startTime.AddDays(-1);

                        LastDayBarCreationTime = startTime;
                }
                else if (symbol.Market == StringTable.CryptoMarket())
                {
                        SnapshotResponse snapshotCrypto = RestClient.GetCryptoSnapshot(ApiKey, symbol.Ticker);
                        if (snapshotCrypto is null) return null;
                        if (snapshotCrypto.Status != StringTable.OkStatus()) return null;

                        dayBar = new DayBar(symbol.Ticker, Core.Instance.TimeUtils.DateTimeUtcNow);
                        FillFromSnapshot(dayBar, snapshotCrypto);

                        // Crypto bars are stamped with the current time, so they become outdated
                        // 24 hours later.
                        LastDayBarCreationTime = Core.Instance.TimeUtils.DateTimeUtcNow;
                }
            }
			catch (Exception e)
            {
                // Any exception is logged and falls through, keeping the previous bar. After that, ticks
                // keep updating that bar until a later request succeeds.
                Core.Instance.Loggers.Log(e);
            }

            // A new bar replaces the previous one only when this request produced one.
            if (dayBar != null)
                LastDayBar = dayBar;
            return dayBar;
        }

        /// <summary>
        /// NaN marks a bound as unset. The method returns true when either bound moved. Example:
        /// with High 10 and Low 8, a value of 11 sets High to 11 and returns true; a value of 9
        /// returns false.
        /// </summary>
        private static bool UpdateHighLow(DayBar m, double n)
        {
            bool num = false;
            if (double.IsNaN(m.High) || m.High < n)
            {
                m.High = n;
                num = true;
            }
            if (double.IsNaN(m.Low) || m.Low > n)
            {
                m.Low = n;
                num = true;
            }
            return num;
        }

        private static void FillFromSnapshot(DayBar m, SnapshotResponse n)
        {
            SnapshotBar day = n.SnapshotData.Day;
            // Both Open and Close at zero means there is no session data yet. Open, High, Low and
            // Volume then keep their defaults, while the previous close and last trade are still
            // copied.
            if (day.Open != 0 || day.Close != 0)
            {
                m.Open = day.Open;
                m.High = day.High;
                m.Low = day.Low;
                m.Volume = day.Volume;
            }

            m.PreviousClose = n.SnapshotData.PrevDay.Close;
            m.Last = n.SnapshotData.LastTrade.Price;
            m.LastSize = n.SnapshotData.LastTrade.Size;
        }

        public DayBar ProcessQuote(Quote quote1)
        {
	        var changed = false;

	        var dayBar = LastDayBar;
	        if (dayBar is null)
		        return null;

	        // Midpoint uses the mean of the two sides: Ask 10.2 and Bid 10.0 give 10.1. Other
	        // history types leave changed false.
	        changed = OHLCUpdateType switch {
		        HistoryType.Ask => UpdateHighLow(dayBar, quote1.Ask),
		        HistoryType.Bid => UpdateHighLow(dayBar, quote1.Bid),
		        HistoryType.Midpoint => UpdateHighLow(dayBar, (quote1.Ask + quote1.Bid) / 2.0),
		        _ => changed
	        };

	        return changed ? dayBar : null;
        }

        public DayBar ProcessLast(Last last)
        {
	        var changed = false;

	        var dayBar = LastDayBar;
	        if (dayBar is null)
		        return null;

	        // Trade prices move the range only when the bar follows Last.
	        if (HistoryType.Last == OHLCUpdateType)
		        changed = UpdateHighLow(dayBar, last.Price);

	        return changed ? dayBar : null;
        }

        public DayBar ProcessMark(Mark mark)
        {
	        var changed = false;

	        var dayBar = LastDayBar;
	        if (dayBar is null)
		        return null;

	        // Mark prices also move the range only when the bar follows Last.
	        if (HistoryType.Last == OHLCUpdateType)
		        changed = UpdateHighLow(dayBar, mark.Price);

	        return changed ? dayBar : null;
        }

        /// <summary>
        /// Stays DateTime.MinValue until a request succeeds, so the manager treats a bar that never
        /// loaded as outdated.
        /// </summary>
        public DateTime LastDayBarCreationTime { get; private set; }

		/// <summary>
		/// Chooses which tick price feeds High and Low: Ask, Bid or Midpoint from quotes, or Last
		/// from trades and marks.
		/// </summary>
		public HistoryType OHLCUpdateType { get; set; }
		public Func<string, PolygonSymbol> GetSymbolAction { get; internal set; }
		public string ApiKey { get; internal set; }
	}
}
