using System.Data.Common;
using System.Data.SQLite;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Modules.Utilities.SQLite.Extensions;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.BusinessLayer.VolumeAnalysis.Storage;

namespace SQLiteVolumeAnalysisLocalStorage.Extensions;

/// <summary>
/// The query layer SQLiteVolumeAnalysisLocalStorage calls, under the names it calls. The schema (version 3) is the one
/// SQLiteConnectionExtensions creates and migrates: a description row per symbol and period (its id is the "table
/// number"), bar rows and price-level rows keyed by description id and bar time, and request rows holding the stored
/// time ranges per description and per price-level flag (the "interval summary"). Where that class has the query,
/// the call goes to it; the rest is written here with the values as parameters.
/// </summary>
internal static class VolumeAnalysisStorageQueries
{
    private const string VOLUME_TIME_DATA_TABLE_NAME = "volume_time_data";
    private const string VOLUME_PRICE_DATA_TABLE_NAME = "volume_price_data";
    private const string REQUEST_TABLE_NAME = "request";

    internal static void CreateTablesV3(this SQLiteConnection connection, SQLiteTransaction transaction)
        => connection.CreateAllTables(transaction);

    internal static void UpgradeTablesV3(this SQLiteConnection connection, SQLiteTransaction transaction, int currentVersion, int targetVersion)
        => SQLiteConnectionExtensions.Update(connection, transaction, currentVersion, targetVersion);

    internal static int? ReadVolumeAnalysisTableNumber(this SQLiteConnection connection, SQLiteTransaction transaction, VolumeAnalysisDescription description)
        => connection.Contains(transaction, description);

    internal static int AddMissingVolumeAnalysisTable(this SQLiteConnection connection, SQLiteTransaction transaction, VolumeAnalysisDescription description)
        => connection.AddDescription(transaction, description);

    internal static IEnumerable<VolumeAnalysisData> ReadVolumeAnalysis(this SQLiteConnection connection, SQLiteTransaction transaction, int tableNumber, Interval<DateTime> interval, bool hasPriceLevels)
        => connection.GetVolumeAnalysis(transaction, tableNumber, interval, hasPriceLevels);

    internal static void InsertOrUpdateVolumeAnalysis(this SQLiteConnection connection, SQLiteTransaction transaction, IList<VolumeAnalysisData> volumeAnalysis, int tableNumber, bool hasPriceLevels)
        => connection.InsertIntoVolumeDataTimeTable(transaction, volumeAnalysis, tableNumber, hasPriceLevels);

    /// <summary>
    /// The stored ranges of a description: those saved with price levels, those saved without, or (null) both kinds.
    /// </summary>
    internal static IEnumerable<Interval<DateTime>> ReadIntervalSummary(this SQLiteConnection connection, SQLiteTransaction transaction, int tableNumber, bool? hasPriceLevels = null)
    {
        var q = $"SELECT \"from\", \"to\" FROM {REQUEST_TABLE_NAME} WHERE description_id = @description_id";
        if (hasPriceLevels != null)
            q += " AND include_price_levels = @include_price_levels";

        using var cmd = connection.CreateCommand(q).WithTransaction(transaction);
        cmd.Parameters.AddWithValue("@description_id", tableNumber);
        if (hasPriceLevels != null)
            cmd.Parameters.AddWithValue("@include_price_levels", hasPriceLevels.Value);

        var result = new List<Interval<DateTime>>();
        using var reader = cmd.ExecuteReader();
        while (reader.Read())
            result.Add(new Interval<DateTime>(new DateTime(reader.GetInt64(0), DateTimeKind.Utc), new DateTime(reader.GetInt64(1), DateTimeKind.Utc)));
        return result;
    }

    /// <summary>Replaces the stored ranges of a description (of one price-level flag) with the given ones.</summary>
    internal static void InsertOrUpdateIntervalSummary(this SQLiteConnection connection, SQLiteTransaction transaction, IEnumerable<Interval<DateTime>> intervals, int tableNumber, bool hasPriceLevels)
    {
        connection.DeleteIntervalSummary(transaction, tableNumber, hasPriceLevels);

        using var cmd = connection
            .CreateCommand($"INSERT INTO {REQUEST_TABLE_NAME} (description_id, \"from\", \"to\", include_price_levels) VALUES (@description_id, @from, @to, @include_price_levels);")
            .WithTransaction(transaction);
        var from = cmd.Parameters.Add("@from", System.Data.DbType.Int64);
        var to = cmd.Parameters.Add("@to", System.Data.DbType.Int64);
        cmd.Parameters.AddWithValue("@description_id", tableNumber);
        cmd.Parameters.AddWithValue("@include_price_levels", hasPriceLevels);

        foreach (var interval in intervals)
        {
            from.Value = interval.From.Ticks;
            to.Value = interval.To.Ticks;
            cmd.ExecuteNonQuery();
        }
    }

    /// <summary>
    /// Brings the stored ranges of a description (of one price-level flag) in line with the bars it still holds: each
    /// range shrinks to the first and last bar left inside it, and a range with no bar left is dropped.
    /// </summary>
    internal static void RecalculateIntervalSummary(this SQLiteConnection connection, SQLiteTransaction transaction, int tableNumber, bool hasPriceLevels)
    {
        var recalculated = new List<Interval<DateTime>>();

        using (var cmd = connection
                   .CreateCommand($"SELECT MIN(time), MAX(time) FROM {VOLUME_TIME_DATA_TABLE_NAME} WHERE description_id = @description_id AND time >= @from AND time <= @to;")
                   .WithTransaction(transaction))
        {
            var from = cmd.Parameters.Add("@from", System.Data.DbType.Int64);
            var to = cmd.Parameters.Add("@to", System.Data.DbType.Int64);
            cmd.Parameters.AddWithValue("@description_id", tableNumber);

            foreach (var interval in connection.ReadIntervalSummary(transaction, tableNumber, hasPriceLevels).ToList())
            {
                from.Value = interval.From.Ticks;
                to.Value = interval.To.Ticks;

                using var reader = cmd.ExecuteReader();
                if (reader.Read() && !reader.IsDBNull(0))
                    recalculated.Add(new Interval<DateTime>(new DateTime(reader.GetInt64(0), DateTimeKind.Utc), new DateTime(reader.GetInt64(1), DateTimeKind.Utc)));
            }
        }

        connection.InsertOrUpdateIntervalSummary(transaction, recalculated, tableNumber, hasPriceLevels);
    }

    /// <summary>
    /// Removes the bars of a description in [from, to] (both inclusive), and their price levels where the data has them.
    /// </summary>
    internal static void DeleteVolumeAnalysis(this SQLiteConnection connection, SQLiteTransaction transaction, int tableNumber, long from, long to, bool hasPriceLevels)
    {
        DeleteRange(VOLUME_TIME_DATA_TABLE_NAME);
        if (hasPriceLevels)
            DeleteRange(VOLUME_PRICE_DATA_TABLE_NAME);

        void DeleteRange(string tableName)
        {
            using var cmd = connection
                .CreateCommand($"DELETE FROM {tableName} WHERE description_id = @description_id AND time >= @from AND time <= @to;")
                .WithTransaction(transaction);
            cmd.Parameters.AddWithValue("@description_id", tableNumber);
            cmd.Parameters.AddWithValue("@from", from);
            cmd.Parameters.AddWithValue("@to", to);
            cmd.ExecuteNonQuery();
        }
    }

    private static void DeleteIntervalSummary(this SQLiteConnection connection, SQLiteTransaction transaction, int tableNumber, bool hasPriceLevels)
    {
        using var cmd = connection
            .CreateCommand($"DELETE FROM {REQUEST_TABLE_NAME} WHERE description_id = @description_id AND include_price_levels = @include_price_levels;")
            .WithTransaction(transaction);
        cmd.Parameters.AddWithValue("@description_id", tableNumber);
        cmd.Parameters.AddWithValue("@include_price_levels", hasPriceLevels);
        cmd.ExecuteNonQuery();
    }
}
