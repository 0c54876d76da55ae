/*
 * Supplies one symbol's figures to a cell and switches the source by DataType. Live values are
 * read straight from the Symbol. Historical values come from daily bars loaded by Reload, where
 * the bar at CurrentDayIndex is compared with the bar one index further on, counting from Begin.
 * Historical figures stay 0 until Reload succeeds, while it runs, and when no bar matches the
 * requested day. Any other data type gives 0.
 */
namespace MarketHeatMapPanel.Renderers.Common
{
    using System;
    using System.Threading;
    using TradingPlatform.BusinessLayer;

    class DataContainer
    {
        public Symbol Symbol { get; set; }
        public HistoricalData HistoricalData { get; set; }
        public bool IsLoading { get; private set; }
        /// <summary>
        /// At least two bars are needed, because each change compares one bar with its neighbour.
        /// </summary>
        public bool HasHistoricalData => HistoricalData != null && HistoricalData.Count > 1;
        /// <summary>
        /// This is 0 or 1: the index, counted from Begin, of the bar that matched the requested day
        /// in Reload.
        /// </summary>
        private int CurrentDayIndex { get; set; }
        public double ChangePercentage
        {
            get
            {
                if (DataType == MarketHeatMapDataType.Live)
                {
                    return Symbol.ChangePercentage;
                }
                else if (DataType == MarketHeatMapDataType.Historical && HasHistoricalData)
                {
                    double previosClosePrice = HistoricalData[CurrentDayIndex + 1, SeekOriginHistory.Begin][PriceType.Close];
                    double currentClosePrice = HistoricalData[CurrentDayIndex, SeekOriginHistory.Begin][PriceType.Close];
                    // A previous close of 105 and a current close of 110 give 4.76; a previous
                    // close of 0 gives an infinite or NaN double rather than an exception.
                    return (currentClosePrice - previosClosePrice) * 100 / previosClosePrice;
                }
                return 0;
            }
        }

        public double Change
        {
            get
            {
                if (DataType == MarketHeatMapDataType.Live)
                {
                    return Symbol.Change;
                }
                else if (DataType == MarketHeatMapDataType.Historical && HasHistoricalData)
                {
                    double previosClosePrice = HistoricalData[CurrentDayIndex + 1, SeekOriginHistory.Begin][PriceType.Close];
                    double currentClosePrice = HistoricalData[CurrentDayIndex, SeekOriginHistory.Begin][PriceType.Close];
                    return currentClosePrice - previosClosePrice;
                }
                return 0;
            }
        }

        public double Volume
        {
            get
            {
                if (DataType == MarketHeatMapDataType.Live)
                {
                    return Symbol.Volume;
                }
                else if (DataType == MarketHeatMapDataType.Historical && HasHistoricalData)
                {
                    return HistoricalData[CurrentDayIndex, SeekOriginHistory.Begin][PriceType.Volume];
                }
                return 0;
            }
        }

        public double HistoryClosePrice
        {
            get
            {
                if (DataType == MarketHeatMapDataType.Historical && HasHistoricalData)
                {
                    // This is the close of the matched day's bar, not of its neighbour.
                    return HistoricalData[CurrentDayIndex, SeekOriginHistory.Begin][PriceType.Close];
                }
                return 0;
            }
        }

        public MarketHeatMapSource Source { get; set; }
        public MarketHeatMapDataType DataType { get; set; }

        internal void Reload(DateTime startDate, CancellationToken token)
        {
            // The old history is cleared and disposed first, so readers see no data (zeros) while
            // the request runs.
            IsLoading = true;
            var prevHistory = HistoricalData;
            HistoricalData = null;
            prevHistory?.Dispose();

            // Requests daily bars from five days before the day through 23:59 of it, leaving room
            // for an earlier bar to compare against.
            var startTime = startDate.Date.AddDays(-5);
            var endTime = startDate.Date.AddHours(23).AddMinutes(59);

            HistoricalData history = Symbol.GetHistory(new HistoryRequestParameters
            {
                CancellationToken = token,
                FromTime = startTime,
                ToTime = endTime,
                Aggregation = new HistoryAggregationTime(Period.DAY1, Symbol.HistoryType)
            });

            // A cancelled request leaves HistoricalData null, although IsLoading is still reset
            // below.
            if (!token.IsCancellationRequested)
            {
                //checking that first candle (current day) is current day
                if (history.Count > 0 && MatchDay(startDate, history[0, SeekOriginHistory.Begin]))
                {
                    CurrentDayIndex = 0;
                    HistoricalData = history;
                }
                else if (history.Count > 2 && MatchDay(startDate, history[1, SeekOriginHistory.Begin]))
                {
                    CurrentDayIndex = 1;
                    HistoricalData = history;
                }
            }
            IsLoading = false;
        }

        /// <summary>
        /// Compares the date of the bar's midpoint, the average of its start and its start plus one
        /// day read as UTC, with startDate. For example, a bar starting at 22:00 UTC has its
        /// midpoint at 10:00 the next day, so it matches that next day.
        /// </summary>
        static bool MatchDay(DateTime startDate, IHistoryItem historyItem)
        {
            var candleTime = new DateTime((historyItem.TicksLeft + (historyItem.TimeLeft.AddDays(1).Ticks)) / 2, DateTimeKind.Utc);
            return candleTime.Year == startDate.Year && candleTime.Month == startDate.Month && candleTime.Day == startDate.Day;
        }
    }
}
