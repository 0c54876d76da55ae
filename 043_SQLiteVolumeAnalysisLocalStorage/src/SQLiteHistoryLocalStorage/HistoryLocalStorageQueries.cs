using System.Collections;
using System.Data.Common;
using System.Data.SQLite;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.History.Storage;
using TradingPlatform.BusinessLayer.Utils;
using SQLiteHistoryStorage;

namespace SQLiteHistoryLocalStorage
{
    /// <summary>
    /// The query layer SQLiteHistoryLocalStorage calls, under the names it calls, joined to the layer that holds these
    /// queries (HistoryStorageQueries): a description row per symbol and aggregation (its id is the history id), item
    /// rows by description id and time in one table per kind of item, and request rows holding the stored ranges.
    /// That layer's table names, column names and SQL sit in the hidden string table (Sql.Strings), so these queries do
    /// not run here: the storage logs the failure of each transaction.
    /// </summary>
    internal static class HistoryLocalStorageQueries
    {
        /// <summary>
        /// Creates the schema of a new file: the tables CreateTables makes, then the steps after version 9 that it does
        /// not take (the volume-profile tables of version 10).
        /// </summary>
        internal static void Migrate(this SQLiteConnection connection, SQLiteTransaction transaction)
        {
            connection.CreateTables(transaction);
            HistoryStorageQueries.Migrate(connection, transaction, 9, SQLiteHistoryLocalStorage.VERSION);
        }

        /// <summary>Runs the migration steps after fromVersion up to toVersion.</summary>
        internal static void Migrate(this SQLiteConnection connection, SQLiteTransaction transaction, int fromVersion, int toVersion)
            => HistoryStorageQueries.Migrate(connection, transaction, fromVersion, toVersion);

        internal static int? ReadHistoryId(this SQLiteConnection connection, SQLiteTransaction transaction, HistoryDescription description)
            => connection.GetDescriptionId(transaction, description);

        internal static void CreateHistoryId(this SQLiteConnection connection, SQLiteTransaction transaction, HistoryDescription description)
            => connection.InsertDescription(transaction, description);

        internal static List<HistoryDescription> ReadHistoryDescriptions(this SQLiteConnection connection, SQLiteTransaction transaction)
            => connection.GetHistoryDescriptions(transaction);

        internal static long ReadHistoryItemsCount(this SQLiteConnection connection, SQLiteTransaction transaction, string table, int historyId)
            => connection.GetItemsCount(transaction, table, historyId);

        /// <summary>Clears the range [from, to] of a history before its new items are written.</summary>
        internal static void WriteHistory(this SQLiteConnection connection, SQLiteTransaction transaction, string table, int historyId, long from, long to)
            => connection.DeleteItems(transaction, table, historyId, from, to);

        internal static void DeleteHistory(this SQLiteConnection connection, SQLiteTransaction transaction, string table, int historyId, long from, long to)
            => connection.DeleteItems(transaction, table, historyId, from, to);

        internal static void WriteHistoryTick(this SQLiteConnection connection, SQLiteTransaction transaction, IList<IHistoryItem> items, int historyId)
            => connection.InsertBars(transaction, items, historyId);

        internal static void WriteHistoryTickBars(this SQLiteConnection connection, SQLiteTransaction transaction, IList<IHistoryItem> items, int historyId)
            => connection.InsertQuotes(transaction, items, historyId);

        internal static void WriteHistoryTime(this SQLiteConnection connection, SQLiteTransaction transaction, IList<IHistoryItem> items, int historyId)
            => connection.InsertTrades(transaction, items, historyId);

        internal static void WriteHistoryLevel2(this SQLiteConnection connection, SQLiteTransaction transaction, IList<IHistoryItem> items, int historyId)
            => connection.InsertLevel2(transaction, items, historyId);

        internal static void WriteHistoryDom(this SQLiteConnection connection, SQLiteTransaction transaction, IList<IHistoryItem> items, int historyId)
            => connection.InsertDom(transaction, items, historyId);

        internal static void WriteHistoryTimeStatistics(this SQLiteConnection connection, SQLiteTransaction transaction, IList<IHistoryItem> items, int historyId)
            => connection.InsertTimeStatistics(transaction, items, historyId);

        internal static void WriteHistoryVolumeProfiles(this SQLiteConnection connection, SQLiteTransaction transaction, IList<IHistoryItem> items, int historyId)
            => connection.InsertVolumeProfile(transaction, items, historyId);

        internal static HistoryRecords ReadHistoryTick(this SQLiteConnection connection, SQLiteTransaction transaction, int historyId, Interval<DateTime> interval)
            => new(connection.ReadBars(transaction, historyId, interval));

        internal static HistoryRecords ReadHistoryTickBars(this SQLiteConnection connection, SQLiteTransaction transaction, int historyId, Interval<DateTime> interval)
            => new(connection.ReadQuotes(transaction, historyId, interval));

        internal static HistoryRecords ReadHistoryTime(this SQLiteConnection connection, SQLiteTransaction transaction, int historyId, Interval<DateTime> interval)
            => new(connection.ReadTrades(transaction, historyId, interval));

        internal static HistoryRecords ReadHistoryLevel2(this SQLiteConnection connection, SQLiteTransaction transaction, int historyId, Interval<DateTime> interval)
            => new(connection.ReadLevel2(transaction, historyId, interval));

        internal static HistoryRecords ReadHistoryDom(this SQLiteConnection connection, SQLiteTransaction transaction, int historyId, Interval<DateTime> interval)
            => new(connection.ReadDom(transaction, historyId, interval));

        internal static HistoryRecords ReadHistoryTimeStatistics(this SQLiteConnection connection, SQLiteTransaction transaction, int historyId, Interval<DateTime> interval)
            => new(connection.ReadTimeStatistics(transaction, historyId, interval));

        internal static HistoryRecords ReadHistoryVolumeProfiles(this SQLiteConnection connection, SQLiteTransaction transaction, int historyId, Interval<DateTime> interval)
            => new(connection.ReadVolumeProfile(transaction, historyId, interval));

        internal static List<Interval<DateTime>> ReadAvailableIntervals(this SQLiteConnection connection, SQLiteTransaction transaction, int historyId)
            => connection.GetRequestIntervals(transaction, historyId);

        internal static void DeleteAvailableIntervals(this SQLiteConnection connection, SQLiteTransaction transaction, int historyId)
            => connection.DeleteRequestIntervals(transaction, historyId);

        internal static void CreateAvailableIntervals(this SQLiteConnection connection, SQLiteTransaction transaction, int historyId, IEnumerable<Interval<DateTime>> intervals)
            => connection.InsertRequestIntervals(transaction, historyId, intervals);
    }

    /// <summary>The rows of a history read, one record each; disposing it closes the reader.</summary>
    internal sealed class HistoryRecords : IEnumerable<DbDataRecord>, IDisposable
    {
        private readonly SQLiteDataReader reader;

        internal HistoryRecords(SQLiteDataReader reader) => this.reader = reader;

        public IEnumerator<DbDataRecord> GetEnumerator()
        {
            foreach (DbDataRecord record in this.reader)
                yield return record;
        }

        IEnumerator IEnumerable.GetEnumerator() => this.GetEnumerator();

        public void Dispose() => this.reader.Dispose();
    }
}
