/*
 * Keeps a local SQLite cache of order-history records together with the time intervals that cache
 * covers. Connect must run first: it opens the file and creates the schema or upgrades it to
 * VERSION inside one transaction. Each public operation then runs in its own transaction against
 * two tables. ORDERS_HISTORY holds one row per record, keyed for range queries by last_update_time
 * in ticks. REQUEST holds the from/to tick pairs of the covered intervals, which Save rewrites in
 * full on every call.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Data.SQLite;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Modules.Utilities.SQLite;
using TradingPlatform.BusinessLayer.Modules.Utilities.SQLite.Extensions;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.BusinessLayer.Utils.Storage;

namespace SQLiteOrdersHistoryLocalStorage;

public sealed class SQLiteOrdersHistoryLocalStorage : SQLiteStorage, IOrdersHistoryLocalStorage
{
    #region Static fields

    /// <summary>
    /// Migration steps keyed by the target schema version; Update runs the entry for each version
    /// above the stored one, and versions without an entry are skipped.
    /// </summary>
    private static readonly Dictionary<int, MigrationAction> s_actions = new();

    /// <summary>
    /// Table and column names are taken from each constant's own identifier via nameof, so renaming
    /// a constant renames the SQL table or column it produces.
    /// </summary>
    private const string ORDERS_HISTORY = nameof(ORDERS_HISTORY);

    /// <summary>
    /// Table listing the covered intervals, one row per from/to pair.
    /// </summary>
    private const string REQUEST = nameof(REQUEST);

    private const string order_id = nameof(order_id);

    private const string symbol_id = nameof(symbol_id);

    private const string account_id = nameof(account_id);

    private const string last_update_time = nameof(last_update_time);

    private const string status = nameof(status);

    private const string original_status = nameof(original_status);

    private const string order_type_id = nameof(order_type_id);

    private const string total_quantity = nameof(total_quantity);

    private const string filled_quantity = nameof(filled_quantity);

    private const string side = nameof(side);

    private const string time_in_force = nameof(time_in_force);

    private const string expiration_time = nameof(expiration_time);

    private const string price = nameof(price);

    private const string trigger_price = nameof(trigger_price);

    private const string trail_offset = nameof(trail_offset);

    private const string average_fill_price = nameof(average_fill_price);

    private const string position_id = nameof(position_id);

    private const string group_id = nameof(group_id);

    private const string comment = nameof(comment);

    private const string remarks = nameof(remarks);

    /// <summary>
    /// Quoted wherever they appear in SQL, because FROM and TO are SQL keywords.
    /// </summary>
    private const string from = nameof(from);

    private const string to = nameof(to);

    #endregion

    // ReSharper disable once InconsistentNaming
    internal const int VERSION = 1;

    #region SQLiteStorage members

    /// <summary>
    /// The logger is assigned after base.Connect and before the schema transaction, so errors
    /// raised by that transaction go to Core.Instance.Loggers.
    /// </summary>
    public override void Connect(string filePath)
    {
        base.Connect(filePath);

        // ReSharper disable once InconsistentNaming
        LogErrorAction = x => Core.Instance.Loggers.Log(x);
        
        ExecuteTransaction((x, y) =>
        {
            // A version of 0 means a schema that has never been created, so the full schema is
            // built instead of running migrations.
            int version = x.GetVersion();
            if (version == 0)
            {
                Update_0_1(x, y);
            }
            else if (version < VERSION)
            {
                Update(x, y, version, VERSION);
            }
                
            // The version is written to VERSION on every path, so a fresh file, an upgraded file
            // and a current file all end up stamped alike.
            x.SetVersion(y, VERSION);
        });
    }

    #endregion

    #region IOrdersHistoryLocalStorage

    public void Disconnect()
    {
    }

    /// <summary>
    /// Reports only the covered intervals read from REQUEST, not the records themselves.
    /// </summary>
    public OrdersHistoryStorageInfo GetInfo()
    {
        OrdersHistoryStorageInfo info = new();

        ExecuteTransaction((x, y) =>
        {
            info.StoredIntervals = LoadIntervals(x, y).ToList();
        });

        return info;
    }

    /// <summary>
    /// All steps share one transaction, so a failure at any step leaves both the records and the
    /// interval list as they were.
    /// </summary>
    public void Save(OrdersHistoryInterval interval)
    {
        ExecuteTransaction((x, y) =>
        {
            // Delete data.

            Delete(
                x,
                y,
                interval.Interval.From.Ticks,
                interval.Interval.To.Ticks);

            // Insert data.

            Insert(x, y, interval.OrdersHistory);

            // Optimize intervals.

            IEnumerable<Interval<DateTime>> intervals = LoadIntervals(x, y)
                .Concat(new[] { interval.Interval })
                .Optimize();

            // Clean.

            Clean(x, y);

            // Save intervals.

            Save(x, y, intervals);
        });
    }

    /// <summary>
    /// BETWEEN includes both ends, so records whose last_update_time equals interval.From or
    /// interval.To are returned.
    /// </summary>
    public OrdersHistoryInterval Load(Interval<DateTime> interval)
    {
        List<MessageOrderHistory> data = new();

        ExecuteTransaction((x, y) =>
        {
            #region ReSharper disable

            // The ordinals read below follow the column order of this SELECT, so a column added or
            // moved here must be matched there.
            string sql = $"SELECT {order_id}, {symbol_id}, {account_id}, {last_update_time}, {status}, {original_status}, {order_type_id}, {total_quantity}, {filled_quantity}, {side}, {time_in_force}, {expiration_time}, {price}, {trigger_price}, {trail_offset}, {average_fill_price}, {position_id}, {group_id}, {comment}, {remarks} FROM {ORDERS_HISTORY} WHERE {last_update_time} BETWEEN {interval.From.Ticks} AND {interval.To.Ticks};"; // SQL

            #endregion

            using SQLiteCommand command = x.CreateCommand(sql).WithTransaction(y);
            using SQLiteDataReader reader = command.ExecuteReader();
            foreach (DbDataRecord item in reader)
            {
                data.Add(
                    new MessageOrderHistory(item.GetString(1))
                    {
                        OrderId = item.GetString(0),
                        AccountId = item.GetString(2),
                        LastUpdateTime = new DateTime(item.GetInt64(3), DateTimeKind.Utc),
                        Status = (OrderStatus)item.GetInt64(4),
                        OriginalStatus = item.IsDBNull(5) ? string.Empty : item.GetString(5),
                        OrderTypeId = item.GetString(6),
                        TotalQuantity = item.GetDouble(7),
                        FilledQuantity = item.GetDouble(8),
                        Side = (Side)item.GetInt64(9),
                        TimeInForce = (TimeInForce)item.GetInt64(10),
                        ExpirationTime = new DateTime(item.GetInt64(11), DateTimeKind.Utc),
                        Price = item.IsDBNull(12) ? double.NaN : item.GetDouble(12),
                        TriggerPrice = item.IsDBNull(13) ? double.NaN : item.GetDouble(13),
                        TrailOffset = item.IsDBNull(14) ? double.NaN : item.GetDouble(14),
                        AverageFillPrice = item.IsDBNull(15) ? double.NaN : item.GetDouble(15),
                        PositionId = item.IsDBNull(16) ? string.Empty : item.GetString(16),
                        GroupId = item.IsDBNull(17) ? string.Empty : item.GetString(17),
                        Comment = item.IsDBNull(18) ? string.Empty : item.GetString(18),
                        Remarks = item.IsDBNull(19) ? string.Empty : item.GetString(19)
                    });
            }
        });

        return new()
        {
            Interval = interval,
            OrdersHistory = data
        };
    }

    public void Delete(Interval<DateTime> interval)
    {
        // Clean empties REQUEST completely, so after this call no covered intervals are recorded
        // at all, not just the ones overlapping the deleted range.
        ExecuteTransaction((x, y) =>
        {
            Delete(x, y, interval.From.Ticks, interval.To.Ticks);
            Clean(x, y);
        });
    }

    #endregion

    #region Static methods

    // ReSharper disable once InconsistentNaming
    private static void Insert(SQLiteConnection x, SQLiteTransaction y, IEnumerable<MessageOrderHistory> z)
    {
        // ReSharper disable once InconsistentNaming
        string aa = x.CreateInsertInto20ValuesQuery(ORDERS_HISTORY);

        // One prepared command inserts 10 rows at a time using 20 parameters per row, which makes
        // 200 parameters, filled in the column order of ORDERS_HISTORY.
        SQLiteCommand ab = x.CreateCommandN(10, 20, aa).WithTransaction(y);

        // i is the next parameter slot in the current batch; m is the number of records written so
        // far.
        int i = 0;

        int m = 0;

        foreach (MessageOrderHistory item in z)
        {
            // Runs before the current record is written: once 10, 20 and so on records have been
            // filled, the full batch is sent and i goes back to 0. A batch that fills exactly at
            // the last record is left for the tail step below.
            if (m is not 0 && m % 10 is 0)
            {
                ab.ExecuteNonQuery();

                i = 0;
            }

            ab.Parameters[i++].Value = item.OrderId;

            ab.Parameters[i++].Value = item.SymbolId;

            ab.Parameters[i++].Value = item.AccountId;

            ab.Parameters[i++].Value = item.LastUpdateTime.Ticks;

            ab.Parameters[i++].Value = item.Status;

            ab.Parameters[i++].Value = item.OriginalStatus;

            ab.Parameters[i++].Value = item.OrderTypeId;

            ab.Parameters[i++].Value = item.TotalQuantity;

            ab.Parameters[i++].Value = item.FilledQuantity;

            ab.Parameters[i++].Value = (int)item.Side;

            ab.Parameters[i++].Value = (int)item.TimeInForce;

            ab.Parameters[i++].Value = item.ExpirationTime.Ticks;

            ab.Parameters[i++].Value = item.Price;

            ab.Parameters[i++].Value = item.TriggerPrice;

            ab.Parameters[i++].Value = item.TrailOffset;

            ab.Parameters[i++].Value = item.AverageFillPrice;

            ab.Parameters[i++].Value = item.PositionId;

            ab.Parameters[i++].Value = item.GroupId;

            ab.Parameters[i++].Value = item.Comment;

            ab.Parameters[i++].Value = item.Remarks;

            m++;
        }

        // Sends the last, partial or full batch. With 23 records, batches run at m = 10 and m =
        // 20, leaving i = 60. A command for 60 / 20 = 3 rows is built and the first 60 values are
        // copied into it. With no records, i stays 0 and nothing runs.
        if (i > 0)
        {
            SQLiteCommand ac = ab;

            ab = x.CreateCommandN(i / 20, 20, aa).WithTransaction(y);

            // Copies by position, so the first i values of the batch command map onto the smaller
            // command's parameters.
            for (m = 0; m < ab.Parameters.Count; m++)
            {
                ab.Parameters[m].Value = ac.Parameters[m].Value;
            }

            ab.ExecuteNonQuery();
        }
    }

    /// <summary>
    /// Runs one INSERT per interval, with the tick values written straight into the SQL text.
    /// </summary>
    private static void Save(SQLiteConnection x, SQLiteTransaction y, IEnumerable<Interval<DateTime>> z)
    {
        foreach (Interval<DateTime> item in z)
        {
            #region ReSharper disable

            string sql = $"INSERT INTO {REQUEST} (\"{from}\", \"{to}\") VALUES ({item.From.Ticks}, {item.To.Ticks});"; // SQL

            #endregion

            using SQLiteCommand command = x.CreateCommand(sql).WithTransaction(y);
            command.ExecuteNonQuery();
        }
    }

    private static List<Interval<DateTime>> LoadIntervals(SQLiteConnection x, SQLiteTransaction y)
    {
        List<Interval<DateTime>> intervals = new();

        #region ReSharper disable

        string sql = $"SELECT \"{from}\", \"{to}\" FROM {REQUEST};"; // SQL

        #endregion

        using SQLiteCommand command = x.CreateCommand(sql).WithTransaction(y);
        using SQLiteDataReader reader = command.ExecuteReader();
        // Values are read by column name and cast to long, because the columns were created as INT
        // and hold ticks.
        foreach (DbDataRecord item in reader)
        {
            long from = (long)item[SQLiteOrdersHistoryLocalStorage.from];
            long to = (long)item[SQLiteOrdersHistoryLocalStorage.to];
            intervals.Add(new Interval<DateTime>(new DateTime(from, DateTimeKind.Utc), new DateTime(to, DateTimeKind.Utc)));
        }

        return intervals;
    }

    private static void Delete(SQLiteConnection x, SQLiteTransaction y, long z, long aa)
    {
        #region ReSharper disable

        // BETWEEN includes both ends, matching the range used by Load.
        string sql = $"DELETE FROM {ORDERS_HISTORY} WHERE {last_update_time} BETWEEN {z} AND {aa};"; // SQL

        #endregion

        using SQLiteCommand command = x.CreateCommand(sql).WithTransaction(y);
        command.ExecuteNonQuery();
    }

    private static void Clean(SQLiteConnection x, SQLiteTransaction y)
    {
        #region ReSharper disable

        // Removes every interval row; callers rebuild REQUEST afterwards if they need it.
        string sql = $"DELETE FROM {REQUEST};"; // SQL

        #endregion

        using SQLiteCommand command = x.CreateCommand(sql).WithTransaction(y);
        command.ExecuteNonQuery();
    }

    // ReSharper disable once InconsistentNaming
    private static void Update_0_1(SQLiteConnection x, SQLiteTransaction y)
    {
        // Creates the version 1 schema: 20 record columns whose order sets the parameter order
        // used by Insert.
        using (SQLiteCommand ab = x.CreateTable(
                   ORDERS_HISTORY,
                   new Dictionary<string, string>
                   {
                       [order_id] = SQLiteType.TEXT,
                       [symbol_id] = SQLiteType.TEXT,
                       [account_id] = SQLiteType.TEXT,
                       [last_update_time] = SQLiteType.INT,
                       [status] = SQLiteType.INT,
                       [original_status] = SQLiteType.TEXT,
                       [order_type_id] = SQLiteType.TEXT,
                       [total_quantity] = SQLiteType.DOUBLE,
                       [filled_quantity] = SQLiteType.DOUBLE,
                       [side] = SQLiteType.INT,
                       [time_in_force] = SQLiteType.INT,
                       [expiration_time] = SQLiteType.INT,
                       [price] = SQLiteType.DOUBLE,
                       [trigger_price] = SQLiteType.DOUBLE,
                       [trail_offset] = SQLiteType.DOUBLE,
                       [average_fill_price] = SQLiteType.DOUBLE,
                       [position_id] = SQLiteType.TEXT,
                       [group_id] = SQLiteType.TEXT,
                       [comment] = SQLiteType.TEXT,
                       [remarks] = SQLiteType.TEXT
                   }).WithTransaction(y))
        {
            ab.ExecuteNonQuery();
        }

        // Index on last_update_time, the only column the BETWEEN filters in Load and Delete use.
        using (SQLiteCommand ab = x.CreateIndex("ORDERS_HISTORY_INDEX", ORDERS_HISTORY, new[] { last_update_time }).WithTransaction(y))
        {
            ab.ExecuteNonQuery();
        }

        // Interval table storing the tick values of each range's start and end.
        using (SQLiteCommand ab = x.CreateTable(REQUEST,
                   new Dictionary<string, string>
                   {
                       [from] = SQLiteType.INT,
                       [to] = SQLiteType.INT
                   }).WithTransaction(y))
        {
            ab.ExecuteNonQuery();
        }
    }

    // ReSharper disable once InconsistentNaming
    private static void Update(SQLiteConnection x, SQLiteTransaction y, int z, int aa)
    {
        // ReSharper disable once ForCanBeConvertedToForeach

        for (int i = z + 1; i <= aa; i++)
        {
            // Goes from z + 1 up to and including aa. For example, from stored version 1 to
            // version 3, it looks up steps 2 and 3 in that order.
            if (s_actions.TryGetValue(i, out MigrationAction? action))
            {
                action.Invoke(x, y);
            }
        }
    }

    #endregion
}
