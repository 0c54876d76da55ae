/*
 * Keeps trading history in a SQLite file. Each public operation runs as one ExecuteTransaction
 * callback, calling extension methods on the callback's first argument and passing the second
 * along to every call. Most operations first look up the numeric history id for a
 * HistoryDescription. GetHistoryAggregationSqlTableName then picks which SQLiteHistoryMigratorV10
 * table holds rows for that aggregation. Save writes items and folds the saved interval into the
 * stored list of available intervals, Delete removes rows and subtracts the interval from that
 * list, Load rebuilds item objects from rows, and GetInfo reports intervals and counts. Connect
 * has to run first, because it brings the schema to VERSION.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Data.SQLite;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.History.Storage;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Modules.Utilities.SQLite;
using TradingPlatform.BusinessLayer.Modules.Utilities.SQLite.Extensions;
using TradingPlatform.BusinessLayer.Utils;

namespace SQLiteHistoryLocalStorage
{
    /// <summary>
    /// Adds no state of its own beyond what SQLiteStorage holds; every operation below goes through
    /// the inherited ExecuteTransaction.
    /// </summary>
    public sealed class SQLiteHistoryLocalStorage : SQLiteStorage, IHistoryLocalStorage
    {
        /// <summary>
        /// Schema version stamped into the file on every Connect; a file reporting a lower non-zero
        /// version is migrated from that version up to this one.
        /// </summary>
        internal const int VERSION = 10;

        public override void Connect(string filePath)
        {
            base.Connect(filePath);
            // Assigned after the base connect returns and before the migration transaction below
            // is started.
            this.LogErrorAction = x => Core.Instance.Loggers.Log(x);
            this.ExecuteTransaction((x, y) =>
            {
                // A reported version of 0 is treated as a database with no schema, so the full
                // migration runs; for example a file at 8 gets Migrate(y, 8, 10) instead.
                int version = x.GetVersion();
                if (version == 0)
                {
                    x.Migrate(y);
                }
                else if (version < VERSION)
                {
                    x.Migrate(y, version, VERSION);
                }
                // Runs in every branch, so a file that already reports 10 or more is not migrated
                // and is recorded as 10.
                x.SetVersion(y, VERSION);
            });
        }

        public void Disconnect()
        {
        }

        /// <summary>
        /// Explicit interface member that forwards to the inherited Vacuum, so callers holding the
        /// interface reach the base implementation.
        /// </summary>
        void IHistoryLocalStorage.Vacuum()
        {
            this.Vacuum();
        }

        public void Save(HistoryInterval historyInterval)
        {
            this.ExecuteTransaction((x, y) =>
            {
                // Get-or-create: when no id exists yet, the description is registered and read
                // back, because CreateHistoryId's result is not used to obtain the id.
                var historyId = x.ReadHistoryId(y, historyInterval.Description);
                if (!historyId.HasValue)
                {
                    x.CreateHistoryId(y, historyInterval.Description);
                    historyId = x.ReadHistoryId(y, historyInterval.Description);
                }
                // Reached only if the id is still missing after creation; the exception leaves the
                // callback before any history rows are written.
                if (!historyId.HasValue)
                {
                    throw new InvalidOperationException($"Cannot create history id for {historyInterval.Description}");
                }
                // Resolved before writing, so an unsupported aggregation or tick type throws here
                // with nothing written for this interval.
                var historyTableName = GetHistoryAggregationSqlTableName(historyInterval.Description.Aggregation);
                // Interval bounds are passed as DateTime.Ticks, the same unit that Delete uses for
                // its bounds.
                x.WriteHistory(y, historyTableName, historyId.Value, historyInterval.Interval.From.Ticks, historyInterval.Interval.To.Ticks);
                // Each of the seven table names GetHistoryAggregationSqlTableName can return has a
                // case here, so the default branch is reached only if that mapping gains a new
                // table.
                switch (historyTableName)
                {
                    case SQLiteHistoryMigratorV10.SQL_AGGREGATION_TICK:
                        x.WriteHistoryTick(y, historyInterval.History, historyId.Value);
                        break;
                    case SQLiteHistoryMigratorV10.SQL_AGGREGATION_TICK_BAR:
                        x.WriteHistoryTickBars(y, historyInterval.History, historyId.Value);
                        break;
                    case SQLiteHistoryMigratorV10.SQL_AGGREGATION_LEVEL_2:
                        x.WriteHistoryLevel2(y, historyInterval.History, historyId.Value);
                        break;
                    case SQLiteHistoryMigratorV10.SQL_AGGREGATION_DOM:
                        x.WriteHistoryDom(y, historyInterval.History, historyId.Value);
                        break;
                    case SQLiteHistoryMigratorV10.SQL_AGGREGATION_TIME:
                        x.WriteHistoryTime(y, historyInterval.History, historyId.Value);
                        break;
                    case SQLiteHistoryMigratorV10.SQL_AGGREGATION_TIME_STATISTICS:
                        x.WriteHistoryTimeStatistics(y, historyInterval.History, historyId.Value);
                        break;
                    case SQLiteHistoryMigratorV10.SQL_AGGREGATION_VOLUME_PROFIL:
                        x.WriteHistoryVolumeProfiles(y, historyInterval.History, historyId.Value);
                        break;
                    default:
                        throw new Exception("Not implemented");
                }
                // The stored intervals plus the newly saved one go through Optimize; the old
                // interval rows are then deleted and the result written back, so the table holds
                // exactly the Optimize output.
                var availableIntervals = x.ReadAvailableIntervals(y, historyId.Value)
                    .Concat(new[] { historyInterval.Interval })
                    .Optimize();
                x.DeleteAvailableIntervals(y, historyId.Value);
                x.CreateAvailableIntervals(y, historyId.Value, availableIntervals);
            });
        }

        public HistoryInterval Load(HistoryDescription description, Interval<DateTime> interval)
        {
            // Filled inside the transaction callback and returned after it; an exception thrown
            // inside the callback ends Load before the return below.
            var history = new List<IHistoryItem>();
            this.ExecuteTransaction((x, y) =>
            {
                // Unlike Save, a description with no id is not registered here; Load throws
                // instead.
                var historyId = x.ReadHistoryId(y, description);
                if (!historyId.HasValue)
                {
                    throw new SQLiteStorageException($"Cannot create history id for {description}");
                }
                var historyTableName = GetHistoryAggregationSqlTableName(description.Aggregation);
                // Mirrors the Save switch with one reader per table; there is no default, but
                // every table name the mapping returns has a case.
                switch (historyTableName)
                {
                    // Tick, tick-bar and time aggregations all map to this table, and
                    // ReadHistoryTickRow turns each row into a HistoryItemBar.
                    case SQLiteHistoryMigratorV10.SQL_AGGREGATION_TICK:
                        using (var reader = x.ReadHistoryTick(y, historyId.Value, interval))
                            foreach (var record in reader)
                                history.Add(ReadHistoryTickRow(record));
                        break;
                    // Bid/ask tick history is stored in this table, and ReadBarRow turns each row
                    // into a HistoryItemTick.
                    case SQLiteHistoryMigratorV10.SQL_AGGREGATION_TICK_BAR:
                        using (var reader = x.ReadHistoryTickBars(y, historyId.Value, interval))
                            foreach (var record in reader)
                                history.Add(ReadBarRow(record));
                        break;
                    case SQLiteHistoryMigratorV10.SQL_AGGREGATION_LEVEL_2:
                        using (var reader = x.ReadHistoryLevel2(y, historyId.Value, interval))
                            foreach (var record in reader)
                                history.Add(ReadLevel2Row(record));
                        break;
                    case SQLiteHistoryMigratorV10.SQL_AGGREGATION_TIME:
                        using (var reader = x.ReadHistoryTime(y, historyId.Value, interval))
                            foreach (var record in reader)
                                history.Add(ReadTradeTimeRow(record));
                        break;
                    case SQLiteHistoryMigratorV10.SQL_AGGREGATION_DOM:
                        // Rows come back flat, one level-2 entry per row; column 0 is the string
                        // grouping key and column 1 the snapshot time.
                        using (var reader = x.ReadHistoryDom(y, historyId.Value, interval))
                        {
                            var historyItemDoms = new Dictionary<string, HistoryItemDom>();
                            foreach (var record in reader)
                            {
                                var ticksLeft = record.GetString(0);
                                // The first row for a key creates the snapshot and appends it to
                                // history, so snapshots keep the order in which their keys first
                                // appear; later rows with the same key only add entries to it.
                                if (!historyItemDoms.TryGetValue(ticksLeft, out var historyItemDom))
                                {
                                    historyItemDom = new HistoryItemDom { TicksLeft = record.GetInt64(1) };
                                    historyItemDoms[ticksLeft] = historyItemDom;
                                    history.Add(historyItemDom);
                                }
                                // Column order here differs from ReadLevel2Row: the DOM reader
                                // puts the key and snapshot time first, so entry columns start at
                                // 2 and no Closed flag is read.
                                var historyItemLevel2 = new HistoryItemLevel2
                                {
                                    Id = record.GetString(2),
                                    TicksLeft = record.GetInt64(3),
                                    Price = record.GetDouble(4),
                                    Size = record.GetDouble(5),
                                    PriceType = (QuotePriceType)record.GetInt64(6),
                                };
                                // Entries whose price type is neither Bid nor Ask are read but not
                                // added to the snapshot.
                                switch (historyItemLevel2.PriceType)
                                {
                                    case QuotePriceType.Bid:
                                        historyItemDom.Bids.Add(historyItemLevel2);
                                        break;
                                    case QuotePriceType.Ask:
                                        historyItemDom.Asks.Add(historyItemLevel2);
                                        break;
                                }
                            }
                        }
                        break;
                    case SQLiteHistoryMigratorV10.SQL_AGGREGATION_TIME_STATISTICS:
                        using (var reader = x.ReadHistoryTimeStatistics(y, historyId.Value, interval))
                            foreach (var record in reader)
                                history.Add(ReadTimeStatisticsRow(record));
                        break;
                    case SQLiteHistoryMigratorV10.SQL_AGGREGATION_VOLUME_PROFIL:
                        using (var reader = x.ReadHistoryVolumeProfiles(y, historyId.Value, interval))
                        {
                            // Groups rows by the Int64 time in column 0; each row is one price
                            // level of that profile.
                            var historyItemDoms = new Dictionary<long, HistoryItemVolumeProfile>();
                            foreach (var record in reader)
                            {
                                var ticksLeft = record.GetInt64(0);
                                if (!historyItemDoms.TryGetValue(ticksLeft, out var historyItemDom))
                                {
                                    historyItemDom = new HistoryItemVolumeProfile { TicksLeft = ticksLeft };
                                    historyItemDoms[ticksLeft] = historyItemDom;
                                    history.Add(historyItemDom);
                                }
                                double key = record.GetDouble(1);
                                // Keyed by the price in column 1, so a repeated price within the
                                // same profile overwrites the earlier level instead of adding a
                                // second one.
                                historyItemDom.PriceLevels[key] = new VolumeDataItem()
                                {
                                    Volume = record.IsDBNull(2) ? double.NaN : record.GetDouble(2),
                                    BuyVolume = record.IsDBNull(3) ? double.NaN : record.GetDouble(3),
                                    SellVolume = record.IsDBNull(4) ? double.NaN : record.GetDouble(4),
                                    Trades = record.GetInt32(5),
                                    BuyTrades = record.GetInt32(6),
                                    SellTrades = record.GetInt32(7),
                                };
                            }
                        }
                        break;
                }
            });
            // The Interval in the result is the requested one, not the span of the rows actually
            // found.
            return new HistoryInterval { Description = description, Interval = interval, History = history };
        }

        /// <summary>
        /// Reads columns in the order time, open, close, high, low, volume, tick count, open
        /// interest, funding rate, quote asset volume. Prices and tick count must be non-null; the
        /// other values become NaN when null.
        /// </summary>
        private static IHistoryItem ReadHistoryTickRow(DbDataRecord x)
        {
            return new HistoryItemBar
            {
                TicksLeft = x.GetInt64(0),
                Open = x.GetDouble(1),
                Close = x.GetDouble(2),
                High = x.GetDouble(3),
                Low = x.GetDouble(4),
                Volume = x.IsDBNull(5) ? double.NaN : x.GetDouble(5),
                Ticks = x.GetInt64(6),
                OpenInterest = x.IsDBNull(7) ? double.NaN : x.GetDouble(7),
                FundingRate = x.IsDBNull(8) ? double.NaN : x.GetDouble(8),
                QuoteAssetVolume = x.IsDBNull(9) ? double.NaN : x.GetDouble(9),
            };
        }

        /// <summary>
        /// Builds a HistoryItemTick from the bid/ask table. Null prices and sizes become NaN, and a
        /// null tick direction becomes the enum's zero value.
        /// </summary>
        private static IHistoryItem ReadBarRow(DbDataRecord x)
        {
            return new HistoryItemTick
            {
                TicksLeft = x.GetInt64(0),
                Bid = x.IsDBNull(1) ? double.NaN : x.GetDouble(1),
                BidSize = x.IsDBNull(2) ? double.NaN : x.GetDouble(2),
                Ask = x.IsDBNull(3) ? double.NaN : x.GetDouble(3),
                AskSize = x.IsDBNull(4) ? double.NaN : x.GetDouble(4),
                BidTickDirection = !x.IsDBNull(5) ? (TickDirection)x.GetInt64(5) : 0,
                AskTickDirection = !x.IsDBNull(6) ? (TickDirection)x.GetInt64(6) : 0,
            };
        }

        /// <summary>
        /// Maps a trade row. Price and aggressor flag are required, null buyer or seller become
        /// empty strings, null numeric extras become NaN and a null tick direction becomes zero.
        /// </summary>
        private static IHistoryItem ReadTradeTimeRow(DbDataRecord x)
        {
            return new HistoryItemLast
            {
                TicksLeft = x.GetInt64(0),
                Price = x.GetDouble(1),
                Volume = x.IsDBNull(2) ? double.NaN : x.GetDouble(2),
                AggressorFlag = (AggressorFlag)x.GetInt64(3),
                TickDirection = !x.IsDBNull(4) ? (TickDirection)x.GetInt64(4) : 0,
                OpenInterest = x.IsDBNull(5) ? double.NaN : x.GetDouble(5),
                Buyer = x.IsDBNull(6) ? string.Empty : x.GetString(6),
                Seller = x.IsDBNull(7) ? string.Empty : x.GetString(7),
                FundingRate = x.IsDBNull(8) ? double.NaN : x.GetDouble(8),
                QuoteAssetVolume = x.IsDBNull(9) ? double.NaN : x.GetDouble(9),
            };
        }

        /// <summary>
        /// Column order is id, time, price, size, price type, closed flag; none of the columns is
        /// null-checked.
        /// </summary>
        private static IHistoryItem ReadLevel2Row(DbDataRecord x)
        {
            return new HistoryItemLevel2
            {
                Id = x.GetString(0),
                TicksLeft = x.GetInt64(1),
                Price = x.GetDouble(2),
                Size = x.GetDouble(3),
                PriceType = (QuotePriceType)x.GetInt64(4),
                Closed = x.GetBoolean(5),
            };
        }

        /// <summary>
        /// Trade counts are read as 64-bit values and narrowed to int by the casts; null volumes
        /// become NaN.
        /// </summary>
        private static IHistoryItem ReadTimeStatisticsRow(DbDataRecord x)
        {
            return new HistoryItemTimeStatistics
            {
                TicksLeft = x.GetInt64(0),
                Volume = x.IsDBNull(1) ? double.NaN : x.GetDouble(1),
                BuyVolume = x.IsDBNull(2) ? double.NaN : x.GetDouble(2),
                SellVolume = x.IsDBNull(3) ? double.NaN : x.GetDouble(3),
                Trades = (int)x.GetInt64(4),
                BuyTrades = (int)x.GetInt64(5),
                SellTrades = (int)x.GetInt64(6),
            };
        }

        public void Delete(HistoryDescription description, Interval<DateTime> interval)
        {
            this.ExecuteTransaction((x, y) =>
            {
                var historyId = x.ReadHistoryId(y, description);
                if (!historyId.HasValue)
                {
                    // As in Load, a description with no id throws; nothing is deleted and no id is
                    // created.
                    throw new SQLiteStorageException($"Cannot create history id for {description}".ToString());
                }
                var historyTableName = GetHistoryAggregationSqlTableName(description.Aggregation);
                // Removes rows for this id whose time falls within the interval's From and To
                // ticks, in the table the aggregation maps to.
                x.DeleteHistory(y, historyTableName, historyId.Value, interval.From.Ticks, interval.To.Ticks);
                // Each stored interval is replaced by whatever Subtract leaves after removing the
                // deleted interval; empty pieces are dropped so no zero-length intervals are
                // stored.
                var availableIntervals = x.ReadAvailableIntervals(y, historyId.Value)
                    .SelectMany(x => x.Subtract(new[] { interval }))
                    .Where(x => !x.IsEmpty)
                    .ToArray();
                // The old list is always cleared; new rows are written only if something remains,
                // so deleting the whole stored range leaves the id with no available intervals.
                x.DeleteAvailableIntervals(y, historyId.Value);
                if (availableIntervals.Any())
                {
                    x.CreateAvailableIntervals(y, historyId.Value, availableIntervals);
                }
            });
        }

        /// <summary>
        /// Each scope flag is checked on its own, so one call can fill stored intervals, the item
        /// count, both or neither.
        /// </summary>
        public HistoryStorageInfo GetInfo(HistoryDescription description, HistoryStorageInfoScope scope)
        {
            var info = new HistoryStorageInfo();
            this.ExecuteTransaction((x, y) =>
            {
                var historyId = x.ReadHistoryId(y, description);
                if (!historyId.HasValue)
                {
                    // An unknown description is not an error here: the callback returns early and
                    // the caller gets an info object with its default values.
                    return;
                }
                if (scope.HasFlag(HistoryStorageInfoScope.StoredIntervals))
                {
                    info.StoredIntervals = x.ReadAvailableIntervals(y, historyId.Value).ToList();
                }
                if (scope.HasFlag(HistoryStorageInfoScope.ItemsCount))
                {
                    // The table lookup happens only for ItemsCount, so an aggregation the mapping
                    // rejects fails only when a count is requested.
                    var historyTableName = GetHistoryAggregationSqlTableName(description.Aggregation);
                    info.ItemsCount = x.ReadHistoryItemsCount(y, historyTableName, historyId.Value);
                }
            });
            return info;
        }

        /// <summary>
        /// Returns a new list on each call, filled from the descriptions read inside one
        /// transaction.
        /// </summary>
        public List<HistoryDescription> GetAllAvailableHistoryDescriptions()
        {
            var currentHistoryDescriptions = new List<HistoryDescription>();

            this.ExecuteTransaction((x, y) =>
            {
                var historyDescriptions = x.ReadHistoryDescriptions(y);
                // A null result from the reader leaves the list empty instead of failing on
                // AddRange.
                if (historyDescriptions == null)
                {
                    return;
                }

                currentHistoryDescriptions.AddRange(historyDescriptions);
            });

            return currentHistoryDescriptions;
        }

        /// <summary>
        /// Several aggregations share a table: tick bars and time bars both use the tick table,
        /// both DOM kinds use the DOM table, and tick aggregations split by history type between
        /// the time table (Last) and the tick-bar table (BidAsk).
        /// </summary>
        private static string GetHistoryAggregationSqlTableName(HistoryAggregation aggregation)
        {
            switch (aggregation)
            {
                case HistoryAggregationTick tick:
                    switch (tick.HistoryType)
                    {
                        case HistoryType.Last:
                            return SQLiteHistoryMigratorV10.SQL_AGGREGATION_TIME;
                        case HistoryType.BidAsk:
                            return SQLiteHistoryMigratorV10.SQL_AGGREGATION_TICK_BAR;
                        default:
                            // Tick history types other than Last and BidAsk have no table, so
                            // Save, Load, Delete and a count request in GetInfo all throw for
                            // them.
                            throw new Exception("Not implemented " + tick.HistoryType);
                    }
                case HistoryAggregationTickBars:
                case HistoryAggregationTime:
                    return SQLiteHistoryMigratorV10.SQL_AGGREGATION_TICK;
                case HistoryAggregationLevel2:
                    return SQLiteHistoryMigratorV10.SQL_AGGREGATION_LEVEL_2;
                case HistoryAggregationDomByTime:
                case HistoryAggregationDomByUpdatesCount:
                    return SQLiteHistoryMigratorV10.SQL_AGGREGATION_DOM;
                case HistoryAggregationTimeStatistics:
                    return SQLiteHistoryMigratorV10.SQL_AGGREGATION_TIME_STATISTICS;
                case HistoryAggregationVolumeProfile:
                    return SQLiteHistoryMigratorV10.SQL_AGGREGATION_VOLUME_PROFIL;
                default:
                    // Any other aggregation type also throws; the message includes the
                    // aggregation's Name.
                    throw new Exception("Not implemented " + aggregation.Name);
            }
        }
    }
}
