/*
 * Keeps a local SQLite cache of volume analysis bars. A description table holds one row per symbol
 * and period. A time table holds one aggregate row per bar, and a price table holds per-price rows
 * for the same bars. A request table records which tick ranges were already fetched. Every method
 * extends an open SQLiteConnection and attaches the caller's transaction to each command, so the
 * caller decides commit or rollback. Callers first resolve a description id with Contains or
 * AddDescription, then pass that id when reading or writing bars and ranges; times are stored as
 * DateTime ticks and read back as UTC.
 */
using System.Data.Common;
using System.Data.SQLite;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Modules.Utilities.SQLite.Extensions;
using TradingPlatform.BusinessLayer.Modules.Utilities.SQLite;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.BusinessLayer.VolumeAnalysis.Storage;

namespace SQLiteVolumeAnalysisLocalStorage.Extensions;

public static class SQLiteConnectionExtensions
{
    #region Table names

    /// <summary>
    /// One aggregate row per bar, identified by description_id plus the bar's start ticks in the
    /// time column.
    /// </summary>
    private const string VOLUME_TIME_DATA_TABLE_NAME = "volume_time_data";

    /// <summary>
    /// One row per price level of a bar, sharing description_id and time with its bar row in the
    /// time table.
    /// </summary>
    private const string VOLUME_PRICE_DATA_TABLE_NAME = "volume_price_data";

    /// <summary>
    /// One row per symbol id and period pair; its id is what the other tables store in
    /// description_id.
    /// </summary>
    private const string DESCRIPTION_TABLE_NAME = "description";

    /// <summary>
    /// Tick ranges already requested for a description, with the flag saying whether price levels
    /// were part of that request.
    /// </summary>
    private const string REQUEST_TABLE_NAME = "request";

    #endregion

    #region Table columns

    private const string ID_COLUMN_NAME = "id";

    /// <summary>
    /// Bar start stored as DateTime.Ticks in a BIGINT column, so range filters compare plain
    /// integers.
    /// </summary>
    private const string TIME_COLUMN_NAME = "time";

    private const string PARENT_ID_COLUMN_NAME = "parent_id";

    private const string PRICE_COLUMN_NAME = "price";

    private const string TRADES_COLUMN_NAME = "trades";

    private const string BUY_TRADES_COLUMN_NAME = "buy_trades";

    private const string SELL_TRADES_COLUMN_NAME = "sell_trades";   

    private const string VOLUME_COLUMN_NAME = "volume";

    private const string BUY_VOLUME_COLUMN_NAME = "buy_volume";

    private const string SELL_VOLUME_COLUMN_NAME = "sell_volume";

    private const string MAX_ONE_TRADE_VOLUME_COLUMN_NAME = "max_one_trade_volume";

    private const string MIN_DELTA_COLUMN_NAME = "min_delta";

    private const string MAX_DELTA_COLUMN_NAME = "max_delta";

    private const string SYMBOL_ID_COLUMN_NAME = "symbol_id";

    private const string PERIOD_COLUMN_NAME = "period";

    private const string DESCRIPTION_ID_COLUMN_NAME = "description_id";

    /// <summary>
    /// Requested range start in ticks, read back by GetSkippedIntervals as a UTC DateTime.
    /// </summary>
    private const string FROM_COLUMN_NAME = "from";

    private const string TO_COLUMN_NAME = "to";

    /// <summary>
    /// Whether the stored range included price levels; GetSkippedIntervals can filter on it.
    /// </summary>
    private const string INCLUDE_PRICE_LEVELS_COLUMN_NAME = "include_price_levels";

    #endregion
    
    #region Database migrations

    /// <summary>
    /// Maps a schema version to the step that upgrades a database to it; Update applies these in
    /// ascending version order.
    /// </summary>
    private static readonly Dictionary<int, MigrationAction> MIGRATIONS = new()
    {
        [2] = Migration_2,
        [3] = Migration_3
    };

    /// <summary>
    /// Adds the min_delta and max_delta REAL columns to both data tables, one command per column,
    /// all inside the caller's transaction.
    /// </summary>
    private static void Migration_2(
        SQLiteConnection connection, 
        SQLiteTransaction transaction)
    {
        using (var cmd = connection
            .AddTableColumn(
                VOLUME_TIME_DATA_TABLE_NAME,
                MIN_DELTA_COLUMN_NAME,
                TableColumn.REAL)
            .WithTransaction(transaction))
        {
            cmd.ExecuteNonQuery();
        }

        using (var cmd = connection
            .AddTableColumn(
                VOLUME_TIME_DATA_TABLE_NAME,
                MAX_DELTA_COLUMN_NAME,
                TableColumn.REAL)
            .WithTransaction(transaction))
        {
            cmd.ExecuteNonQuery();
        }

        using (var cmd = connection
            .AddTableColumn(
                VOLUME_PRICE_DATA_TABLE_NAME,
                MIN_DELTA_COLUMN_NAME,
                TableColumn.REAL)
            .WithTransaction(transaction))
        {
            cmd.ExecuteNonQuery();
        }

        using (var cmd = connection
            .AddTableColumn(
                VOLUME_PRICE_DATA_TABLE_NAME,
                MAX_DELTA_COLUMN_NAME,
                TableColumn.REAL)
            .WithTransaction(transaction))
        {
            cmd.ExecuteNonQuery();
        }
    }

    /// <summary>
    /// Drops the price table and recreates it with no rows, then deletes every description row, so
    /// Contains finds nothing afterwards and later lookups go through AddDescription again.
    /// </summary>
    private static void Migration_3(
        SQLiteConnection connection,
        SQLiteTransaction transaction)
    {
        using (var cmd = connection
            .DropTableIfExists(VOLUME_PRICE_DATA_TABLE_NAME)
            .WithTransaction(transaction))
        {
            cmd.ExecuteNonQuery();
        }

        // Uses the same builder as a new database, so the recreated table already has the delta
        // columns that Migration_2 adds to older tables.
        connection.CreateVolumePriceDataTable(transaction);

        using (var cmd = connection
            .CreateCommand($"DELETE FROM {DESCRIPTION_TABLE_NAME};")
            .WithTransaction(transaction))
        {
            cmd.ExecuteNonQuery();
        }
    }

    #endregion

    #region Migrations predicates

    /// <summary>
    /// Builds the full current schema in one transaction: the three data and description tables
    /// first, then the request table.
    /// </summary>
    internal static void CreateAllTables(
        this SQLiteConnection connection, 
        SQLiteTransaction transaction)
    {
        connection.CreateIndividualTables(transaction);
        connection.CreateRequestTable(transaction);
    }

    /// <summary>
    /// The from and to columns hold ticks, and the flag records whether price levels were
    /// requested.
    /// </summary>
    private static void CreateRequestTable(
        this SQLiteConnection connection,
        SQLiteTransaction transaction)
    {
        var columns = new Dictionary<string, string>
        {
            {DESCRIPTION_ID_COLUMN_NAME, TableColumn.INTEGER},
            {FROM_COLUMN_NAME, TableColumn.BIGINT},
            {TO_COLUMN_NAME, TableColumn.BIGINT},
            {INCLUDE_PRICE_LEVELS_COLUMN_NAME, TableColumn.BOOLEAN},
        };

        using var r = connection
            .CreateTable(REQUEST_TABLE_NAME, columns)
            .WithTransaction(transaction);
        r.ExecuteNonQuery();
    }

    private static void CreateIndividualTables(
        this SQLiteConnection connection,
        SQLiteTransaction transaction)
    {
        // Each builder runs its own CREATE and, for the data tables, its index inside the same
        // transaction.
        connection.CreateVolumeTimeDataTable(transaction);
        connection.CreateVolumePriceDataTable(transaction);
        connection.CreateDescriptionTable(transaction);
    }

    /// <summary>
    /// Symbol id and period are both stored as text, matching how Contains and AddDescription bind
    /// them.
    /// </summary>
    private static void CreateDescriptionTable(
        this SQLiteConnection connection,
        SQLiteTransaction transaction)
    {
        var columns = new Dictionary<string, string>
        {
            {SYMBOL_ID_COLUMN_NAME, TableColumn.TEXT},
            {PERIOD_COLUMN_NAME, TableColumn.TEXT}
        };

        using var r = connection
            .CreateTable(DESCRIPTION_TABLE_NAME, columns)
            .WithTransaction(transaction);
        r.ExecuteNonQuery();
    }

    private static void CreateVolumeTimeDataTable(
        this SQLiteConnection connection,
        SQLiteTransaction transaction)
    {
        var columns = new Dictionary<string, string>
        {
            { DESCRIPTION_ID_COLUMN_NAME, TableColumn.INTEGER },
            { TIME_COLUMN_NAME, TableColumn.BIGINT },
            { TRADES_COLUMN_NAME, TableColumn.INTEGER },
            { BUY_TRADES_COLUMN_NAME, TableColumn.INTEGER },
            { SELL_TRADES_COLUMN_NAME, TableColumn.INTEGER },
            { VOLUME_COLUMN_NAME, TableColumn.REAL },
            { BUY_VOLUME_COLUMN_NAME, TableColumn.REAL },
            { SELL_VOLUME_COLUMN_NAME, TableColumn.REAL },
            { MAX_ONE_TRADE_VOLUME_COLUMN_NAME, TableColumn.REAL },
            { MIN_DELTA_COLUMN_NAME, TableColumn.REAL },
            { MAX_DELTA_COLUMN_NAME, TableColumn.REAL }
        };

        using var r = connection
            .CreateTable(VOLUME_TIME_DATA_TABLE_NAME, columns)
            .WithTransaction(transaction);
        r.ExecuteNonQuery();

        // The composite index on description_id and time serves the WHERE and ORDER BY of the
        // first GetVolumeAnalysis query.
        using var rr = connection
            .CreateIndex(
                $"IDX_{VOLUME_TIME_DATA_TABLE_NAME}_{DESCRIPTION_ID_COLUMN_NAME}",
                VOLUME_TIME_DATA_TABLE_NAME,
                new[] {DESCRIPTION_ID_COLUMN_NAME, TIME_COLUMN_NAME})
            .WithTransaction(transaction);
        rr.ExecuteNonQuery();
    }

    /// <summary>
    /// Mirrors the time table with an extra price column; nothing here makes price unique per bar,
    /// so one bar can have many rows.
    /// </summary>
    private static void CreateVolumePriceDataTable(
        this SQLiteConnection connection,
        SQLiteTransaction transaction)
    {
        var columns = new Dictionary<string, string>
        {
            { DESCRIPTION_ID_COLUMN_NAME, TableColumn.INTEGER },
            { TIME_COLUMN_NAME, TableColumn.BIGINT },
            { PRICE_COLUMN_NAME, TableColumn.REAL },
            { TRADES_COLUMN_NAME, TableColumn.INTEGER },
            { BUY_TRADES_COLUMN_NAME, TableColumn.INTEGER },
            { SELL_TRADES_COLUMN_NAME, TableColumn.INTEGER },
            { VOLUME_COLUMN_NAME, TableColumn.REAL },
            { BUY_VOLUME_COLUMN_NAME, TableColumn.REAL },
            { SELL_VOLUME_COLUMN_NAME, TableColumn.REAL },
            { MAX_ONE_TRADE_VOLUME_COLUMN_NAME, TableColumn.REAL },
            { MIN_DELTA_COLUMN_NAME, TableColumn.REAL },
            { MAX_DELTA_COLUMN_NAME, TableColumn.REAL }
        };

        using var r = connection
            .CreateTable(VOLUME_PRICE_DATA_TABLE_NAME, columns)
            .WithTransaction(transaction);
        r.ExecuteNonQuery();

        // Indexed on description_id and time like the time table, which suits the time-ordered
        // second query in GetVolumeAnalysis.
        using var rr = connection
            .CreateIndex(
                $"IDX_{VOLUME_PRICE_DATA_TABLE_NAME}_{VOLUME_TIME_DATA_TABLE_NAME}",
                VOLUME_PRICE_DATA_TABLE_NAME,
                new[] {DESCRIPTION_ID_COLUMN_NAME, TIME_COLUMN_NAME})
            .WithTransaction(transaction);
        rr.ExecuteNonQuery();
    }

    /// <summary>
    /// Runs every migration with a version above updateVersion and up to extraVersion. For example,
    /// 1 and 3 run Migration_2 then Migration_3. Versions with no entry are skipped. If
    /// updateVersion is not below extraVersion, nothing runs.
    /// </summary>
    internal static void Update(
        this SQLiteConnection connection,
        SQLiteTransaction transaction,
        int updateVersion, 
        int extraVersion)
    {
        for (var version = updateVersion + 1; version <= extraVersion; version++)
        {
            if (!MIGRATIONS.TryGetValue(version, out var action))
                continue;

            action(connection, transaction);
        }
    }

    /// <summary>
    /// Returns the id of the description with this symbol id and period, or null when no row
    /// matches. ExecuteScalar yields null for an empty result, and SQLite returns integers as long,
    /// so any non-long result also gives null.
    /// </summary>
    internal static int? Contains(
        this SQLiteConnection connection,
        SQLiteTransaction transaction,
        VolumeAnalysisDescription vad)
    {
        var q = 
                $"SELECT {ID_COLUMN_NAME} FROM {DESCRIPTION_TABLE_NAME} " +
                $"WHERE {SYMBOL_ID_COLUMN_NAME} = @{SYMBOL_ID_COLUMN_NAME} " +
                $"AND {PERIOD_COLUMN_NAME} = @{PERIOD_COLUMN_NAME};";

        using var cmd = connection.CreateCommand(q).WithTransaction(transaction);
        // A null SymbolId is bound as an empty string, so null and empty symbol ids match the same
        // row.
        cmd.Parameters.AddWithValue($"@{SYMBOL_ID_COLUMN_NAME}", vad.SymbolId ?? string.Empty);
        // Period is compared by its string form, the same text AddDescription writes.
        cmd.Parameters.AddWithValue($"@{PERIOD_COLUMN_NAME}", $"{vad.Period}");

        var raw = cmd.ExecuteScalar();

        if (raw is long l)
            return (int) l;

        return null;
    }

    /// <summary>
    /// Inserts a description row and returns its id from the connection's last inserted rowid.
    /// Nothing here checks for an existing match, so calling Contains first avoids duplicate rows.
    /// The symbol and period are bound the same way as in Contains, so later lookups find this row.
    /// </summary>
    internal static int AddDescription(
        this SQLiteConnection connection,
        SQLiteTransaction transaction,
        VolumeAnalysisDescription vad)
    {
        var q = 
            "INSERT INTO " +
            $"{DESCRIPTION_TABLE_NAME} " +
            $"({SYMBOL_ID_COLUMN_NAME}, {PERIOD_COLUMN_NAME}) " +
            "VALUES " +
            $"(@{SYMBOL_ID_COLUMN_NAME}, @{PERIOD_COLUMN_NAME});";

        using var cmd = connection.CreateCommand(q).WithTransaction(transaction);
        cmd.Parameters.AddWithValue($"@{SYMBOL_ID_COLUMN_NAME}", vad.SymbolId ?? string.Empty);
        cmd.Parameters.AddWithValue($"@{PERIOD_COLUMN_NAME}", $"{vad.Period}");
        cmd.ExecuteNonQuery();

        return (int)connection.LastInsertRowId;
    }

    /// <summary>
    /// Reads every stored request range for a description as UTC intervals, in whatever order
    /// SQLite returns them.
    /// </summary>
    internal static List<Interval<DateTime>> GetSkippedIntervals(
        this SQLiteConnection connection,
        SQLiteTransaction transaction,
        int descriptionId,
        bool? includePriceLevels)
    {
        var r = new List<Interval<DateTime>>();

        var q =
            $"SELECT {FROM_COLUMN_NAME},{TO_COLUMN_NAME} " +
            $"FROM {REQUEST_TABLE_NAME} " +
            $"WHERE {DESCRIPTION_ID_COLUMN_NAME} = {descriptionId}";

        // A null flag leaves out the filter, so ranges stored with either flag value are returned.
        if (includePriceLevels != null)
            q += $" AND {INCLUDE_PRICE_LEVELS_COLUMN_NAME} = {includePriceLevels}";

        using var cmd = connection.CreateCommand(q).WithTransaction(transaction);
        using var reader = cmd.ExecuteReader();

        foreach (DbDataRecord record in reader)
        {
            // The BIGINT ticks arrive as Int64; the DateTimeKind of the values written by
            // InsertIntoSkipped was not stored, so Utc is applied here.
            var from = (long) record[FROM_COLUMN_NAME];
            var to = (long) record[TO_COLUMN_NAME];

            r.Add(new Interval<DateTime>(
                new DateTime(from, DateTimeKind.Utc),
                new DateTime(to, DateTimeKind.Utc)));
        }

        return r;
    }

    /// <summary>
    /// Writes one request row per interval, inlining description id, tick bounds and flag into each
    /// statement. The volumeTimeDataParentId argument goes into the description_id column. An empty
    /// sequence writes nothing.
    /// </summary>
    internal static void InsertIntoSkipped(
        this SQLiteConnection connection,
        SQLiteTransaction transaction,
        IEnumerable<Interval<DateTime>> intervals, 
        int volumeTimeDataParentId, 
        bool includePriceLevels)
    {
        foreach (var item in intervals)
        {
            var q =
                $"INSERT INTO {REQUEST_TABLE_NAME} " +
                $"({DESCRIPTION_ID_COLUMN_NAME},{FROM_COLUMN_NAME},{TO_COLUMN_NAME},{INCLUDE_PRICE_LEVELS_COLUMN_NAME}) " +
                $"VALUES " +
                $"({volumeTimeDataParentId},{item.From.Ticks},{item.To.Ticks},{includePriceLevels});";

            using var cmd = connection.CreateCommand(q).WithTransaction(transaction);
            cmd.ExecuteNonQuery();
        }
    }

    /// <summary>
    /// Targets the request rows of one description with the given flag value, inside the caller's
    /// transaction.
    /// </summary>
    internal static void UpdateSkipped(
        this SQLiteConnection connection,
        SQLiteTransaction transaction,
        int descriptionId, 
        bool includePriceLevels)
    {
        var q =
            $"UPDATE {REQUEST_TABLE_NAME} " +
            $"WHERE {DESCRIPTION_ID_COLUMN_NAME} = {descriptionId} "+
            $"AND {INCLUDE_PRICE_LEVELS_COLUMN_NAME} = {includePriceLevels};";

        using var cmd = connection.CreateCommand(q).WithTransaction(transaction);
        cmd.ExecuteNonQuery();
    }

    /// <summary>
    /// Loads bars whose start ticks lie within the interval, both ends inclusive, sorted by time.
    /// When includePriceLevels is set, it then merges price rows into those bars. If no bars are
    /// found, the price query still runs, but the loop exits on its first row.
    /// </summary>
    internal static IEnumerable<VolumeAnalysisData> GetVolumeAnalysis(
        this SQLiteConnection connection,
        SQLiteTransaction transaction,
        int descriptionId, 
        Interval<DateTime> interval, 
        bool includePriceLevels)
    {
        var l = new List<VolumeAnalysisData>();

        var q =
            $"SELECT {TIME_COLUMN_NAME}, {TRADES_COLUMN_NAME}, {BUY_TRADES_COLUMN_NAME}, {SELL_TRADES_COLUMN_NAME}, {VOLUME_COLUMN_NAME}, {BUY_VOLUME_COLUMN_NAME}, {SELL_VOLUME_COLUMN_NAME}, {MAX_ONE_TRADE_VOLUME_COLUMN_NAME}, {MIN_DELTA_COLUMN_NAME}, {MAX_DELTA_COLUMN_NAME} " +
            $"FROM {VOLUME_TIME_DATA_TABLE_NAME} " +
            $"WHERE {DESCRIPTION_ID_COLUMN_NAME} = {descriptionId} " +
            $"AND {TIME_COLUMN_NAME} >= {interval.From.Ticks} " +
            $"AND {TIME_COLUMN_NAME} <= {interval.To.Ticks} ORDER BY {TIME_COLUMN_NAME}";

        using var cmd = connection.CreateCommand(q).WithTransaction(transaction);
        using var reader = cmd.ExecuteReader();

        foreach (DbDataRecord record in reader)
        {
            var item = new VolumeAnalysisData
            {
                TimeLeft = new DateTime(record.GetInt64(0), DateTimeKind.Utc),
                Total = record.ToVolumeAnalysisItem(1)
            };
            l.Add(item);
        }

        // Both result sets are sorted by time, so a single forward pointer into the bar list
        // merges them without lookups.
        if (includePriceLevels)
        {
            q =
                $"SELECT {TIME_COLUMN_NAME}, {PRICE_COLUMN_NAME}, {TRADES_COLUMN_NAME}, {BUY_TRADES_COLUMN_NAME}, {SELL_TRADES_COLUMN_NAME}, {VOLUME_COLUMN_NAME}, {BUY_VOLUME_COLUMN_NAME}, {SELL_VOLUME_COLUMN_NAME}, {MAX_ONE_TRADE_VOLUME_COLUMN_NAME}, {MIN_DELTA_COLUMN_NAME}, {MAX_DELTA_COLUMN_NAME} " +
                $"FROM {VOLUME_PRICE_DATA_TABLE_NAME} " +
                $"WHERE {DESCRIPTION_ID_COLUMN_NAME} = {descriptionId} " +
                $"AND {TIME_COLUMN_NAME} >= {interval.From.Ticks} " +
                $"AND {TIME_COLUMN_NAME} <= {interval.To.Ticks} ORDER BY {TIME_COLUMN_NAME}";

            using var cmd_1 = connection.CreateCommand(q).WithTransaction(transaction);
            using var reader_1 = cmd_1.ExecuteReader();

            var idx = 0;

            foreach (DbDataRecord record in reader_1)
            {
                // Every bar has been passed, so no later price row can match one.
                if (idx == l.Count)
                    break;

                var timeLeft = record.GetInt64(0);

                // Price rows earlier than the current bar have no bar to attach to and are
                // skipped.
                if (timeLeft < l[idx].TimeLeft.Ticks)
                    continue;

                // Advances to the first bar whose start is not before this price row's time. For
                // example, with bars at 10, 20 and 30, a row at 15 moves idx from 0 to 1 and
                // attaches to the bar at 20, while a row at 35 runs idx to the end.
                while (idx < l.Count && l[idx].TimeLeft.Ticks < timeLeft)
                    idx++;

                if (idx == l.Count)
                    break;
                
                var dataParent = l[idx];

                var priceLevel = record.GetDouble(1);

                // Volume At Price
                var vap = record.ToVolumeAnalysisItem(2);

                // The dictionary is only created for bars that receive a price row, so other bars
                // keep PriceLevels as constructed. A repeated price within one bar overwrites the
                // earlier entry.
                dataParent.PriceLevels ??= new Dictionary<double, VolumeAnalysisItem>();
                dataParent.PriceLevels[priceLevel] = vap;
            }
        }

        return l;
    }

    /// <summary>
    /// Writes each bar as one time table row and then, if asked, writes all price rows. Every row
    /// goes through a single reused command within the caller's transaction.
    /// </summary>
    internal static void InsertIntoVolumeDataTimeTable(
        this SQLiteConnection connection,
        SQLiteTransaction transaction, 
        IList<VolumeAnalysisData> data, 
        int descriptionId, 
        bool includePriceLevels)
    {
        var q =
            $"INSERT INTO {VOLUME_TIME_DATA_TABLE_NAME} " +
            $"({DESCRIPTION_ID_COLUMN_NAME}, {TIME_COLUMN_NAME}, {TRADES_COLUMN_NAME}, {BUY_TRADES_COLUMN_NAME}, {SELL_TRADES_COLUMN_NAME}, {VOLUME_COLUMN_NAME}, {BUY_VOLUME_COLUMN_NAME}, {SELL_VOLUME_COLUMN_NAME}, {MAX_ONE_TRADE_VOLUME_COLUMN_NAME}, {MIN_DELTA_COLUMN_NAME}, {MAX_DELTA_COLUMN_NAME}) " +
            $"VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?);";

        using var cmd = connection.CreateCommand(q).WithTransaction(transaction);

        // Eleven positional parameters, one per placeholder and listed column; the counts must
        // stay equal.
        for (var index = 0; index < 11; index++)
            cmd.Parameters.Add(new SQLiteParameter());

        foreach (var volumeItem in data)
        {
            // Ordinals 0 and 1 carry description id and start ticks; Bind fills the remaining nine
            // from ordinal 2 in column order.
            cmd.Parameters[0].Value = descriptionId;
            cmd.Parameters[1].Value = volumeItem.TimeLeft.Ticks;

            cmd.Bind(volumeItem.Total, 2);

            cmd.ExecuteNonQuery();
        }

        // Price rows are written only after every bar row, in the same transaction.
        if (includePriceLevels)
            connection.InsertIntoVolumePriceDataTimeTable(transaction, data, descriptionId);
    }

    /// <summary>
    /// Writes one price table row per entry of each bar's PriceLevels dictionary, reusing one
    /// twelve-parameter command.
    /// </summary>
    private static void InsertIntoVolumePriceDataTimeTable(
        this SQLiteConnection connection,
        SQLiteTransaction transaction,
        IList<VolumeAnalysisData> data,
        int descriptionId)
    {
        var q =
            $"INSERT INTO {VOLUME_PRICE_DATA_TABLE_NAME} " +
            $"({DESCRIPTION_ID_COLUMN_NAME}, {TIME_COLUMN_NAME}, {PRICE_COLUMN_NAME}, {TRADES_COLUMN_NAME}, {BUY_TRADES_COLUMN_NAME}, {SELL_TRADES_COLUMN_NAME}, {VOLUME_COLUMN_NAME}, {BUY_VOLUME_COLUMN_NAME}, {SELL_VOLUME_COLUMN_NAME}, {MAX_ONE_TRADE_VOLUME_COLUMN_NAME}, {MIN_DELTA_COLUMN_NAME}, {MAX_DELTA_COLUMN_NAME}) " +
            $"VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?);";

        using var cmd = connection.CreateCommand(q).WithTransaction(transaction);

        for (var index = 0; index < 12; index++)
            cmd.Parameters.Add(new SQLiteParameter());

        foreach (var volumeItem in data)
        foreach (var priceLevelItem in volumeItem.PriceLevels)
        {
            cmd.Parameters[0].Value = descriptionId;
            cmd.Parameters[1].Value = volumeItem.TimeLeft.Ticks;
            // The dictionary key is the price level. Bind fills the remaining nine columns from
            // ordinal 3, after description id, ticks and price.
            cmd.Parameters[2].Value = priceLevelItem.Key;

            cmd.Bind(priceLevelItem.Value, 3);

            cmd.ExecuteNonQuery();
        }
    }

    /// <summary>
    /// Runs the same statement against the time table and, only when price levels are included,
    /// against the price table. Rows are limited to one description and to the tick range from to
    /// to, both ends inclusive.
    /// </summary>
    internal static void UpdateMetadataByDescriptionId(
        this SQLiteConnection connection,
        SQLiteTransaction transaction, 
        int descriptionId,
        long from,
        long to,
        bool includePriceLevels)
    {
        UpdateAnalysisItem(VOLUME_TIME_DATA_TABLE_NAME);

        if (!includePriceLevels)
            return;

        UpdateAnalysisItem(VOLUME_PRICE_DATA_TABLE_NAME);

        // Ends the method's steps; what follows is the declaration of the local function used
        // above.
        return;

        // Captures descriptionId, from, to, connection and transaction from the enclosing method,
        // so both tables get identical filters.
        void UpdateAnalysisItem(string tableName)
        {
            var q = $"UPDATE {tableName} " +
                    $"WHERE {DESCRIPTION_ID_COLUMN_NAME} = {descriptionId} " +
                    $"AND {TIME_COLUMN_NAME} >= {from} " +
                    $"AND {TIME_COLUMN_NAME} <= {to};";

            using var cmd = connection.CreateCommand(q).WithTransaction(transaction);
            cmd.ExecuteNonQuery();
        }
    }

    #endregion
}
