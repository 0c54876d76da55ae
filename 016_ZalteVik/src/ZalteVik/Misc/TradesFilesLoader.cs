/*
 * Loads trade ticks for one instrument over a time interval from CSV files stored under a "trades"
 * path, building on the shared FilesLoader base. LoadTradesFromFiles gives the path to the base
 * LoadDataFromFiles and wraps the returned items with an interval computed from the calendar items
 * that come back with them. ReadCsv supplies the trade-specific parsing as an override: each
 * in-range row becomes a HistoryItemLast, and optional columns are detected once from the header.
 * Instances are created only through the static Factory, because the constructor is private.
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
    using TradingPlatform.BusinessLayer.History.Storage;
    using TradingPlatform.BusinessLayer.Utils;

    internal class TradesFilesLoader : FilesLoader<IHistoryItem>
    {
        /// <summary>
        /// Header names used to address columns. AggressorFlag and OpenInterest are optional, so
        /// ReadCsv checks the header for them before any row is read.
        /// </summary>
        private const string CSV_TIME_TICKS_FIELD_NAME = "TimeTicks";
        private const string CSV_PRICE_FIELD_NAME = "Price";
        private const string CSV_SIZE_FIELD_NAME = "Size";
        private const string CSV_AGGRESSOR_FLAG_FIELD_NAME = "AggressorFlag";
        private const string CSV_OPEN_INTEREST_FIELD_NAME = "OpenInterest";



        /// <summary>
        /// Built once in the static constructor around a lambda that calls the private constructor,
        /// so other code can obtain loaders only through it.
        /// </summary>
        internal static FilesLoaderFactory<TradesFilesLoader> Factory { get; }

        static TradesFilesLoader()
        {
            Factory = new FilesLoaderFactory<TradesFilesLoader>((qCacheClient, filesLocalCache) =>
                new TradesFilesLoader(qCacheClient, filesLocalCache)
            );
        }

        private TradesFilesLoader(QCacheClient qCacheClient, IFilesLocalCache filesLocalCache) : base(qCacheClient, filesLocalCache)
        {
        }

        public HistoryInterval LoadTradesFromFiles(string instrumentId, Interval<DateTime> interval, bool forceReload, CancellationToken cancellation)
        {
            // The separator is a literal backslash; for example, instrumentId "ES" gives
            // trades\ES.
            string path = "trades\\" + instrumentId;
            IEnumerable<IHistoryItem> result = LoadDataFromFiles(path, interval, forceReload, cancellation, out QCacheNodeInfo[] calendarItems);

            // A null from either output means there is nothing to wrap, so the caller gets null
            // rather than an empty interval.
            if (result == null || calendarItems == null)
                return null;

            var resultInterval = CalculateResultInterval(calendarItems, interval);

            return new HistoryInterval()
            {
                Interval = resultInterval,
                History = result.ToList(),
            };
        }

        protected override IEnumerable<IHistoryItem> ReadCsv(CsvReader csv, Interval<DateTime> interval, CancellationToken cancellation)
        {
            List<IHistoryItem> list = new List<IHistoryItem>();
            // The header is checked once per file, so ReadItem only asks for optional columns the
            // file actually has.
            bool isAggressorFlagPresent = csv.HeaderRecord.Contains(CSV_AGGRESSOR_FLAG_FIELD_NAME);
            bool isOpenInterestPresent = csv.HeaderRecord.Contains(CSV_OPEN_INTEREST_FIELD_NAME);

            while (csv.Read())
            {
                // On cancellation, reading stops and the rows gathered so far are returned instead
                // of an exception being thrown.
                if (cancellation.IsCancellationRequested)
                    break;

                long timeTicks = long.Parse(csv[CSV_TIME_TICKS_FIELD_NAME], CultureInfo.InvariantCulture);

                // Both bounds are inclusive, and the early break relies on rows being in ascending
                // time order. For example, with From=100 and To=200, ticks 100 and 200 are kept
                // and tick 201 ends the read.
                if (timeTicks >= interval.From.Ticks)
                {
                    if (timeTicks > interval.To.Ticks)
                        break;

                    HistoryItemLast item = new HistoryItemLast()
                    {
                        TicksLeft = timeTicks,
                    };
                    ReadItem(csv, item, isAggressorFlagPresent, isOpenInterestPresent);
                    list.Add(item);
                }
            }

            return list;
        }

        private static void ReadItem(IReaderRow reader, HistoryItemLast item, bool readAggressorFlag, bool readOpenInterest)
        {
            item.Price = double.Parse(reader[CSV_PRICE_FIELD_NAME], CultureInfo.InvariantCulture);
            item.Volume = double.Parse(reader[CSV_SIZE_FIELD_NAME], CultureInfo.InvariantCulture);

            if (readAggressorFlag)
            {
                item.AggressorFlag = Convert(reader[CSV_AGGRESSOR_FLAG_FIELD_NAME]);
                // Tick direction comes from the aggressor side, not from a price comparison. When
                // the column is absent, both fields keep whatever HistoryItemLast sets.
                item.TickDirection = item.AggressorFlag switch
                {
                    AggressorFlag.Buy => TickDirection.PlusTick,
                    AggressorFlag.Sell => TickDirection.MinusTick,
                    AggressorFlag.None => TickDirection.NoChanged,

                    _ => TickDirection.Unknown,
                };
            }

            if (readOpenInterest)
                item.OpenInterest = double.Parse(reader[CSV_OPEN_INTEREST_FIELD_NAME], CultureInfo.InvariantCulture);
        }

        private static AggressorFlag Convert(string aggressorFlag)
        {
            // Matching is exact and case-sensitive, so "buy" or an empty field becomes Unknown.
            return aggressorFlag switch
            {
                "None" => AggressorFlag.None,
                "Buy" => AggressorFlag.Buy,
                "Sell" => AggressorFlag.Sell,
                _ => AggressorFlag.Unknown,
            };
        }
    }
}
