/*
 * Loads volume-analysis bars for one instrument from CSV files, holding either per-price levels or
 * totals only, at one-minute, one-hour or one-day aggregation. The files are block-structured. A
 * row whose first field starts with '#' carries a bar time and opens a block, a TOTAL row fills
 * that block's totals, and any other row is a price level. LoadVolumeAnalysisFromFiles builds the
 * path from the period and the levels flag, hands it to the base LoadDataFromFiles, and wraps the
 * result with an interval computed from the calendar items. ReadCsv is the parsing override, and
 * instances come only from the static Factory.
 */
namespace ZalteVik.Misc
{
    using CsvHelper;
    using HistoryGateway.Client;
    using HistoryGateway.Client.Business.Http;
    using HistoryGateway.Client.Models.Cache;
    using System;
    using System.Collections.Generic;
    using System.Globalization;
    using System.Linq;
    using System.Threading;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Utils;
    using TradingPlatform.BusinessLayer.VolumeAnalysis.Storage;

    internal class VolumeAnalysisFilesLoader : FilesLoader<VolumeAnalysisData>
    {
        /// <summary>
        /// Fields are read by position, not by header name. Column 0 holds a '#'-prefixed time, the
        /// TOTAL marker, or a price.
        /// </summary>
        private const string CSV_TOTAL_SPECIFIER = "TOTAL";
        private const int CSV_PRICE_FIELD_INDEX = 0;
        private const int CSV_TRADES_FIELD_INDEX = 1;
        private const int CSV_VOLUME_FIELD_INDEX = 2;
        private const int CSV_BUY_TRADES_FIELD_INDEX = 3;
        private const int CSV_BUY_VOLUME_FIELD_INDEX = 4;
        private const int CSV_SELL_TRADES_FIELD_INDEX = 5;
        private const int CSV_SELL_VOLUME_FIELD_INDEX = 6;
        private const int CSV_MAX_ONE_TRADE_VOLUME_FIELD_INDEX = 7;
        /// <summary>
        /// The delta columns are optional; FillItem reads them only when the row or header has more
        /// than eight columns.
        /// </summary>
        private const int CSV_MIN_DELTA_FIELD_INDEX = 8;
        private const int CSV_MAX_DELTA_FIELD_INDEX = 9;



        internal static FilesLoaderFactory<VolumeAnalysisFilesLoader> Factory { get; }

        static VolumeAnalysisFilesLoader()
        {
            Factory = new FilesLoaderFactory<VolumeAnalysisFilesLoader>((qCacheClient, filesLocalCache) =>
                new VolumeAnalysisFilesLoader(qCacheClient, filesLocalCache)
            );
        }

        private VolumeAnalysisFilesLoader(QCacheClient qCacheClient, IFilesLocalCache filesLocalCache) : base(qCacheClient, filesLocalCache)
        {
        }

        public VolumeAnalysisInterval LoadVolumeAnalysisFromFiles(string instrumentId, Interval<DateTime> interval, Period period, bool loadLevels, bool forceReload, CancellationToken cancellation)
        {
            // An unsupported period returns null before any file is touched. For example, a
            // five-minute period maps to an empty aggregation.
            string aggregation = GetAggregation(period);
            if (string.IsNullOrEmpty(aggregation))
                return null;

            // For example, loadLevels true, a one-hour period and id "ES" give va\levels\1hrs\ES.
            string path = $"va\\{(loadLevels ? "levels" : "totals")}\\{aggregation}\\{instrumentId}";
            IEnumerable<VolumeAnalysisData> result = LoadDataFromFiles(path, interval, forceReload, cancellation, out QCacheNodeInfo[] calendarItems);

            if (result == null || calendarItems == null)
                return null;

            var resultInterval = CalculateResultInterval(calendarItems, interval);

            return new VolumeAnalysisInterval()
            {
                Interval = resultInterval,
                VolumeAnalysis = result.ToList(),
            };
        }

        protected override IEnumerable<VolumeAnalysisData> ReadCsv(CsvReader csv, Interval<DateTime> interval, CancellationToken cancellation)
        {
            List<VolumeAnalysisData> list = new List<VolumeAnalysisData>();
            // The block being filled. Null means no block is open, or the current block lies
            // before the interval, so its TOTAL and price rows are ignored.
            VolumeAnalysisData data = null;

            while (csv.Read())
            {
                if (cancellation.IsCancellationRequested)
                    break;

                string price = csv[CSV_PRICE_FIELD_INDEX];

                if (IsComment(price))
                {
                    // A block is added to the list only when the next time row or the end of the
                    // data arrives. That is why the previous block is closed here.
                    if (data != null)
                        list.Add(data);
                    data = null;

                    // Substring(1) drops the '#'. RoundtripKind keeps the time kind written in the
                    // text, and malformed text makes Parse throw.
                    DateTime time = DateTime.Parse(price.Substring(1), CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind);
                    // Both bounds are inclusive. A block before From is skipped by leaving data
                    // null, and the first block after To ends the read, which assumes blocks are
                    // in ascending time order.
                    if (time < interval.From)
                        continue;
                    if (time > interval.To)
                        break;

                    data = new VolumeAnalysisData()
                    {
                        TimeLeft = time,
                        Total = new VolumeAnalysisItem(),
                        PriceLevels = new Dictionary<double, VolumeAnalysisItem>(),
                    };
                }
                else if (price == CSV_TOTAL_SPECIFIER)
                {
                    // A TOTAL row outside an open block is ignored.
                    if (data != null)
                        FillItem(csv, data.Total);
                }
                else if (data != null)
                {
                    double pr = double.Parse(price, CultureInfo.InvariantCulture);

                    var item = new VolumeAnalysisItem();
                    FillItem(csv, item);

                    // Indexer assignment means a repeated price within one block keeps the last
                    // row's values rather than throwing as Add would.
                    data.PriceLevels[pr] = item;
                }
            }

            // Adds the final block, which has no following time row. After a cancellation break
            // this is the partly filled block. After the To break, data was already reset to null,
            // so nothing is added.
            if (data != null)
                list.Add(data);

            return list;
        }

        private static string GetAggregation(Period period)
        {
            // Only periods of exactly one minute, one hour or one day map to an aggregation name.
            return period.Ticks switch
            {
                TimeSpan.TicksPerMinute => "1min",
                TimeSpan.TicksPerHour => "1hrs",
                TimeSpan.TicksPerDay => "day",
                _ => string.Empty,
            };
        }

        private static bool IsComment(string priceField)
        {
            // Expects a non-empty first field; an empty one makes the index throw.
            return priceField[0] == '#';
        }

        private static void FillItem(IReaderRow reader, VolumeAnalysisItem item)
        {
            // Trade counts parse as int and volumes as double, all with invariant culture, so a
            // malformed value throws.
            item.Trades = int.Parse(reader[CSV_TRADES_FIELD_INDEX], CultureInfo.InvariantCulture);
            item.Volume = double.Parse(reader[CSV_VOLUME_FIELD_INDEX], CultureInfo.InvariantCulture);
            item.BuyTrades = int.Parse(reader[CSV_BUY_TRADES_FIELD_INDEX], CultureInfo.InvariantCulture);
            item.BuyVolume = double.Parse(reader[CSV_BUY_VOLUME_FIELD_INDEX], CultureInfo.InvariantCulture);
            item.SellTrades = int.Parse(reader[CSV_SELL_TRADES_FIELD_INDEX], CultureInfo.InvariantCulture);
            item.SellVolume = double.Parse(reader[CSV_SELL_VOLUME_FIELD_INDEX], CultureInfo.InvariantCulture);
            item.MaxOneTradeVolume = double.Parse(reader[CSV_MAX_ONE_TRADE_VOLUME_FIELD_INDEX], CultureInfo.InvariantCulture);

            // Either the row's own column count or the header length can enable columns 8 and 9.
            // With exactly eight columns, MinDelta and MaxDelta are left unset, and a missing
            // header makes that half of the test false.
            if (reader.ColumnCount > 8 || reader.HeaderRecord?.Length > 8)
            {
                item.MinDelta = double.Parse(reader[CSV_MIN_DELTA_FIELD_INDEX], CultureInfo.InvariantCulture);
                item.MaxDelta = double.Parse(reader[CSV_MAX_DELTA_FIELD_INDEX], CultureInfo.InvariantCulture);
            }
        }
    }
}
