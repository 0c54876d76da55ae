/*
 * Stores volume-analysis intervals in a SQLite file, one table per analysis description, next to a
 * summary of the time ranges each table holds. Connect must run first; it opens the file and
 * brings the schema to version 3. Save, Load, Delete and GetInfo each look up the description's
 * table number in one transaction: Save creates a missing table, Load and Delete throw, and
 * GetInfo returns empty info. Save and Delete keep the summary in step with the rows they change.
 */
using System.Data.Common;
using System.Data.SQLite;
using SQLiteVolumeAnalysisLocalStorage.Extensions;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Modules.Utilities.SQLite;
using TradingPlatform.BusinessLayer.Modules.Utilities.SQLite.Extensions;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.BusinessLayer.Utils.Storage;
using TradingPlatform.BusinessLayer.VolumeAnalysis.Storage;

namespace SQLiteVolumeAnalysisLocalStorage;

public class SQLiteVolumeAnalysisLocalStorage : SQLiteStorage, IVolumeAnalysisLocalStorage, ILocalStorage
{
    /// <summary>
    /// Schema version that Connect writes into the file after creating or upgrading tables.
    /// </summary>
    internal const int DBStorageVersion = 3;

    public override void Connect(string filePath)
    {
        base.Connect(filePath);

        // Assigned after base.Connect and before the schema transaction, so any use of it from
        // here on goes to the platform logger.
        LogErrorAction = ex => Core.Instance.Loggers.Log(ex);

        base.ExecuteTransaction((conn, tran) =>
        {
            int currentVersion = conn.GetVersion();

            // Version 0 is treated as an empty file and gets the version 3 tables directly; an
            // older version, e.g. 1 or 2, is upgraded from that number to 3.
            if (currentVersion == 0)
            {
                conn.CreateTablesV3(tran);
            }
            else if (currentVersion < DBStorageVersion)
            {
                conn.UpgradeTablesV3(
                    tran,
                    currentVersion,
                    DBStorageVersion);
            }

            // Runs in every case, so a file reporting a version above 3 skips both branches yet is
            // still stamped 3.
            conn.SetVersion(tran, DBStorageVersion);
        });
    }

    public void Disconnect()
    {
    }

    public void Save(VolumeAnalysisInterval volumeAnalysisInterval)
    {
        base.ExecuteTransaction((conn, tran) =>
        {
            int? tableNumber = conn.ReadVolumeAnalysisTableNumber(
                tran,
                volumeAnalysisInterval.Description);

            // An unknown description gets a new table here, so Save, unlike Load and Delete, does
            // not throw for it.
            int validTableNumber = tableNumber.HasValue
                ? tableNumber.Value :
                conn.AddMissingVolumeAnalysisTable(tran, volumeAnalysisInterval.Description);

            // Clears stored rows in the interval's tick range first, so the insert below replaces
            // that range instead of mixing with older rows.
            conn.DeleteVolumeAnalysis(
                tran,
                tableNumber: validTableNumber,
                from: volumeAnalysisInterval.Interval.From.Ticks,
                to: volumeAnalysisInterval.Interval.To.Ticks,
                hasPriceLevels: volumeAnalysisInterval.Description.IncludePriceLevels);

            conn.InsertOrUpdateVolumeAnalysis(
                tran,
                volumeAnalysisInterval.VolumeAnalysis,
                tableNumber: validTableNumber,
                hasPriceLevels: volumeAnalysisInterval.Description.IncludePriceLevels);

            // The summary to write combines the ranges read from storage with the saved interval,
            // passed through Optimize.
            var intervalSummary = conn.ReadIntervalSummary(
                tran,
                tableNumber: validTableNumber,
                hasPriceLevels: volumeAnalysisInterval.Description.IncludePriceLevels).Concat([volumeAnalysisInterval.Interval]).Optimize();

            conn.RecalculateIntervalSummary(
                tran,
                tableNumber: validTableNumber,
                volumeAnalysisInterval.Description.IncludePriceLevels);

            conn.InsertOrUpdateIntervalSummary(
                tran,
                intervalSummary,
                tableNumber: validTableNumber,
                hasPriceLevels: volumeAnalysisInterval.Description.IncludePriceLevels);
        });
    }

    public VolumeAnalysisInterval Load(
        VolumeAnalysisDescription description,
        Interval<DateTime> interval)
    {
        // Description and interval are kept as given; VolumeAnalysis starts empty and is filled
        // inside the transaction.
        var result = new VolumeAnalysisInterval { Description = description, Interval = interval, VolumeAnalysis = []};

        base.ExecuteTransaction((conn, tran) =>
        {
            int? tableNumber = conn.ReadVolumeAnalysisTableNumber(
                tran,
                description);

            // Unlike Save, an unknown description is an error here rather than a reason to create
            // a table.
            if (!tableNumber.HasValue)
            {
                throw new SQLiteStorageException($"The requested data '{description}' is not presented in the storage.");
            }

            // ToList materializes the rows inside the transaction, while the connection is still
            // in use.
            result.VolumeAnalysis = conn.ReadVolumeAnalysis(
                tran,
                tableNumber: tableNumber.Value,
                interval,
                description.IncludePriceLevels).ToList();
        });

        return new VolumeAnalysisInterval
               {
                   Description = result.Description,
                   Interval = result.Interval,
                   VolumeAnalysis = result.VolumeAnalysis
               };
    }

    public void Delete(
        VolumeAnalysisDescription description,
        Interval<DateTime> interval)
    {
        base.ExecuteTransaction((conn, tran) =>
        {
            int? tableNumber = conn.ReadVolumeAnalysisTableNumber(
                tran,
                description);

            if (!tableNumber.HasValue)
            {
                throw new SQLiteStorageException($"The requested data '{description}' is not presented in the storage.");
            }

            conn.DeleteVolumeAnalysis(
                tran,
                tableNumber: tableNumber.Value,
                from: interval.From.Ticks,
                to: interval.To.Ticks,
                hasPriceLevels: description.IncludePriceLevels);

            // Only a recalculation follows the deletion; unlike Save, no combined summary list is
            // written afterwards.
            conn.RecalculateIntervalSummary(
                tran,
                tableNumber: tableNumber.Value,
                description.IncludePriceLevels);
        });
    }

    public VolumeAnalysisStorageInfo GetInfo(
        VolumeAnalysisDescription description)
    {
        VolumeAnalysisStorageInfo result = new();

        base.ExecuteTransaction((conn, tran) =>
        {
            int? tableNumber = conn.ReadVolumeAnalysisTableNumber(
                tran,
                description);

            // No table means nothing stored, so the info object is returned as constructed instead
            // of throwing.
            if (!tableNumber.HasValue)
            {
                return;
            }

            // With price levels the stored ranges are returned as read; without them the summary
            // is read with the default hasPriceLevels and passed through Optimize.
            if (description.IncludePriceLevels)
            {
                result.StoredIntervals = conn.ReadIntervalSummary(
                                                 tran,
                                                 tableNumber: tableNumber.Value,
                                                 hasPriceLevels: true)
                                             .ToList();
            }
            else
            {
                result.StoredIntervals = conn.ReadIntervalSummary(
                                                 tran,
                                                 tableNumber: tableNumber.Value)
                                             .Optimize()
                                             .ToList();
            }
        });

        return result;
    }
}
