/*
 * Keeps trade records in a local SQLite file, together with a list of time ranges recorded as
 * stored, so that trades can be loaded, saved and removed by time interval. Connect must run
 * first: it reads the file's schema version and, for a new file, drops and rebuilds both tables.
 * Save replaces the trades inside an interval and then folds that interval into the ranges kept in
 * the REQUEST table. Delete removes trades in an interval and clears every stored range, and
 * GetInfo reads the ranges back. Load, Save, Delete and GetInfo each run their SQL inside one
 * ExecuteTransaction call, and times are stored as DateTime ticks and read back as UTC.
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
using TradingPlatform.BusinessLayer.Utils.UserTradesLocalStorage;
using LoggingLevel = TradingPlatform.BusinessLayer.LoggingLevel;

namespace SQLiteUserTradesLocalStorage;

public sealed class SQLiteUserTradesLocalStorage : SQLiteStorage, IUserTradesLocalStorage
{
	private const string TableName = "USER_TRADES";

	private const string RequestsTableName = "REQUEST";

	/// <summary>
	/// Holds DateTime ticks as an INTEGER, so interval filters compare plain numbers.
	/// </summary>
	private const string TimeName = "time";

	private const string TradeIdName = "trade_id";

	private const string SymbolIdName = "symbol_id";

	private const string AccountIdName = "account_id";

	private const string PriceName = "price";

	private const string QuantityName = "quantity";

	private const string SideName = "side";

	private const string PositionImpactTypeName = "position_impact_type";

	private const string GrossPnlValueName = "gross_pnl_value";

	private const string GrossPnlAssetName = "gross_pnl_asset";

	private const string NetPnlValueName = "net_pnl_value";

	private const string NetPnlAssetName = "net_pnl_asset";

	private const string FeeValueName = "fee_value";

	private const string FeeAssetName = "fee_asset";

	private const string OrderIdName = "order_id";

	private const string OrderTypeIdName = "order_type_id";

	private const string PositionIdName = "position_id";

	private const string CommentName = "comment";

	private const string FromName = "from";

	private const string ToName = "to";

	/// <summary>
	/// The schema version that Connect writes to the file after any migration.
	/// </summary>
	internal const int Version = 1;

	/// <summary>
	/// Maps a target schema version to the step that brings the file up to it. Version 1 drops both
	/// tables and rebuilds them, which discards any stored data.
	/// </summary>
	private static readonly Dictionary<int, MigrationAction> Actions = new Dictionary<int, MigrationAction>
	{
		{
			1,
			RecreateTables
		}
	};

	public override void Connect(string filePath)
	{
		base.Connect(filePath);
		// Sends exceptions handed to LogErrorAction to the platform logger.
		LogErrorAction = static delegate(Exception ex)
		{
			Core.Instance.Loggers.Log(ex);
		};
		ExecuteTransaction(delegate(SQLiteConnection connection, SQLiteTransaction transaction)
		{
			// A version of 0 marks a file with no schema yet, so migration 1 builds the tables.
			// Files already at version 1 skip migration and only have the version written again.
			int version = connection.GetVersion();
			if (version == 0)
			{
				MigrateFrom(connection, transaction, 0, 1);
			}
			else if (version < 1)
			{
				MigrateFrom(connection, transaction, version, 1);
			}
			connection.SetVersion(transaction, 1);
		});
	}

	public void Disconnect()
	{
	}

	public UserTradesInterval Load(Interval<DateTime> interval)
	{
		List<MessageTrade> trades = new List<MessageTrade>();
		ExecuteTransaction(delegate(SQLiteConnection connection, SQLiteTransaction transaction)
		{
			// Both bounds are inclusive, so a trade whose ticks equal interval.To is returned.
			string cmdText = $"SELECT {TradeIdName}, {SymbolIdName}, {AccountIdName}, {TimeName}, {PriceName}, {QuantityName}, {SideName}, {PositionImpactTypeName}, {GrossPnlValueName}, {GrossPnlAssetName}, {NetPnlValueName}, {NetPnlAssetName}, {FeeValueName}, {FeeAssetName}, {OrderIdName}, {OrderTypeIdName}, {PositionIdName}, {CommentName} FROM {"USER_TRADES"} WHERE {TimeName}>={interval.From.Ticks} AND {TimeName}<={interval.To.Ticks}";
			SQLiteCommand command = connection.CreateCommand(cmdText).WithTransaction(transaction);
			try
			{
				using IDataReader reader = command.ExecuteReader();
				while (reader.Read())
				{
					// Columns are read by position, so this order must match the SELECT list
					// above. A null PnL or fee value yields a null item, and a null asset or text
					// column becomes an empty string.
					trades.Add(new MessageTrade
					{
						TradeId = reader.GetString(0),
						SymbolId = reader.GetString(1),
						AccountId = reader.GetString(2),
						DateTime = new DateTime(reader.GetInt64(3), DateTimeKind.Utc),
						Price = reader.GetDouble(4),
						Quantity = reader.GetDouble(5),
						Side = (Side)reader.GetInt64(6),
						PositionImpactType = (PositionImpactType)reader.GetInt64(7),
						GrossPnl = ((!reader.IsDBNull(8)) ? new PnLItem
						{
							Value = reader.GetDouble(8),
							AssetID = (reader.IsDBNull(9) ? string.Empty : reader.GetString(9))
						} : null),
						NetPnl = ((!reader.IsDBNull(10)) ? new PnLItem
						{
							Value = reader.GetDouble(10),
							AssetID = (reader.IsDBNull(11) ? string.Empty : reader.GetString(11))
						} : null),
						Fee = ((!reader.IsDBNull(12)) ? new PnLItem
						{
							Value = reader.GetDouble(12),
							AssetID = (reader.IsDBNull(13) ? string.Empty : reader.GetString(13))
						} : null),
						OrderId = (reader.IsDBNull(14) ? string.Empty : reader.GetString(14)),
						OrderTypeId = (reader.IsDBNull(15) ? string.Empty : reader.GetString(15)),
						PositionId = (reader.IsDBNull(16) ? string.Empty : reader.GetString(16)),
						Comment = (reader.IsDBNull(17) ? string.Empty : reader.GetString(17))
					});
				}
			}
			finally
			{
				command?.Dispose();
			}
		});
		return new UserTradesInterval
		{
			Interval = interval,
			Trades = trades
		};
	}

	public void Save(UserTradesInterval interval)
	{
		ExecuteTransaction(delegate(SQLiteConnection connection, SQLiteTransaction transaction)
		{
			// The interval's old trades are deleted first, so the saved list fully replaces them
			// rather than adding to them.
			DeleteIntervalTrades(connection, transaction, interval.Interval.From.Ticks, interval.Interval.To.Ticks);
			SaveTrades(connection, transaction, interval.Trades);
			// Joins the stored ranges with the new interval and runs them through Optimize. The
			// REQUEST table is then emptied and refilled with the result, all in the same
			// transaction.
			IEnumerable<Interval<DateTime>> value = IntervalExtensions.Optimize(GetRequestsIntervals(connection, transaction).Concat(new Interval<DateTime>[1] { interval.Interval }));
			DeleteRequests(connection, transaction);
			SaveRequests(connection, transaction, value);
		});
	}

	public void Delete(Interval<DateTime> interval)
	{
		ExecuteTransaction(delegate(SQLiteConnection connection, SQLiteTransaction transaction)
		{
			DeleteIntervalTrades(connection, transaction, interval.From.Ticks, interval.To.Ticks);
			// Clears every stored range, not just the deleted interval, so GetInfo returns an
			// empty list afterwards.
			DeleteRequests(connection, transaction);
		});
	}

	public UsersTradesStorageInfo GetInfo()
	{
		UsersTradesStorageInfo info = new UsersTradesStorageInfo();
		ExecuteTransaction(delegate(SQLiteConnection connection, SQLiteTransaction transaction)
		{
			info.StoredIntervals = GetRequestsIntervals(connection, transaction).ToList();
		});
		return info;
	}

	private static void CreateTableIfNotExist(SQLiteConnection connection, SQLiteTransaction transaction)
	{
		// Builds the trade table, an index on time that speeds up the range filters in Load and
		// Delete, and the REQUEST table of from/to tick pairs.
		using (SQLiteCommand tradesCommand = connection.CreateTable("USER_TRADES", new Dictionary<string, string>
		{
			["trade_id"] = "TEXT",
			["symbol_id"] = "TEXT",
			["account_id"] = "TEXT",
			["time"] = "INTEGER",
			["price"] = "REAL",
			["quantity"] = "REAL",
			["side"] = "INTEGER",
			["position_impact_type"] = "INTEGER",
			["gross_pnl_value"] = "REAL",
			["gross_pnl_asset"] = "TEXT",
			["net_pnl_value"] = "REAL",
			["net_pnl_asset"] = "TEXT",
			["fee_value"] = "REAL",
			["fee_asset"] = "TEXT",
			["order_id"] = "TEXT",
			["order_type_id"] = "TEXT",
			["position_id"] = "TEXT",
			["comment"] = "TEXT"
		}).WithTransaction(transaction))
		{
			tradesCommand.ExecuteNonQuery();
		}
		using (SQLiteCommand indexCommand = connection.CreateIndex("USER_TRADES__INDEX__TIME", "USER_TRADES", new[] { "time" }).WithTransaction(transaction))
		{
			indexCommand.ExecuteNonQuery();
		}
		using SQLiteCommand command = connection.CreateTable("REQUEST", new Dictionary<string, string>
		{
			["from"] = "INTEGER",
			["to"] = "INTEGER"
		}).WithTransaction(transaction);
		command.ExecuteNonQuery();
	}

	private static void RecreateTables(SQLiteConnection connection, SQLiteTransaction transaction)
	{
		// Both tables are dropped before CreateTableIfNotExist runs, so the rebuild starts from
		// empty tables.
		using (SQLiteCommand tradesCommand = connection.DropTableIfExists(TableName).WithTransaction(transaction))
		{
			tradesCommand.ExecuteNonQuery();
		}
		using (SQLiteCommand requestsCommand = connection.DropTableIfExists(RequestsTableName).WithTransaction(transaction))
		{
			requestsCommand.ExecuteNonQuery();
		}
		CreateTableIfNotExist(connection, transaction);
	}

	private static void MigrateFrom(SQLiteConnection connection, SQLiteTransaction transaction, int from, int to)
	{
		// Runs each registered step for versions from+1 up to to, in order, skipping versions with
		// no entry. From 0 to 1 runs only step 1.
		for (int i = from + 1; i <= to; i++)
		{
			if (Actions.TryGetValue(i, out var _))
			{
				Actions[i](connection, transaction);
			}
		}
	}

	private static void DeleteIntervalTrades(SQLiteConnection connection, SQLiteTransaction transaction, long from, long to)
	{
		// Uses the same inclusive bounds as Load, so Save removes exactly the rows that Load would
		// return for the interval.
		string cmdText = $"DELETE FROM {TableName} WHERE {TimeName}>={from} AND {TimeName}<={to}";
		SQLiteCommand command = connection.CreateCommand(cmdText).WithTransaction(transaction);
		try
		{
			command.ExecuteNonQuery();
		}
		finally
		{
			command?.Dispose();
		}
	}

	private static void SaveTrades(SQLiteConnection connection, SQLiteTransaction transaction, IEnumerable<MessageTrade> trades)
	{
		string text = $"INSERT OR REPLACE INTO {"USER_TRADES"} ({TradeIdName},{SymbolIdName},{AccountIdName},{TimeName},{PriceName},{QuantityName},{SideName},{PositionImpactTypeName},{GrossPnlValueName},{GrossPnlAssetName},{NetPnlValueName},{NetPnlAssetName},{FeeValueName},{FeeAssetName},{OrderIdName},{OrderTypeIdName},{PositionIdName},{CommentName}) VALUES ";
		// The command is built for 10 rows of 18 parameters each, and parameters are filled in
		// sequence through num.
		SQLiteCommand command = connection.CreateCommandN(10, 18, text).WithTransaction(transaction);
		int num = 0;
		int num2 = 0;
		foreach (MessageTrade trade in trades)
		{
			// Before writing the 11th, 21st and later trades, the full batch of 10 is sent and num
			// restarts at 0. Example: with 23 trades, batches run before trades 11 and 21, and 3
			// trades are left over.
			if (num2 != 0 && num2 % 10 == 0)
			{
				command.ExecuteNonQuery();
				num = 0;
			}
			command.Parameters[num++].Value = trade.TradeId;
			command.Parameters[num++].Value = trade.SymbolId;
			command.Parameters[num++].Value = trade.AccountId;
			command.Parameters[num++].Value = trade.DateTime.Ticks;
			command.Parameters[num++].Value = trade.Price;
			command.Parameters[num++].Value = trade.Quantity;
			command.Parameters[num++].Value = (int)trade.Side;
			command.Parameters[num++].Value = (int)trade.PositionImpactType;
			command.Parameters[num++].Value = trade.GrossPnl?.Value;
			command.Parameters[num++].Value = trade.GrossPnl?.AssetID;
			command.Parameters[num++].Value = trade.NetPnl?.Value;
			command.Parameters[num++].Value = trade.NetPnl?.AssetID;
			command.Parameters[num++].Value = trade.Fee?.Value;
			command.Parameters[num++].Value = trade.Fee?.AssetID;
			command.Parameters[num++].Value = trade.OrderId;
			command.Parameters[num++].Value = trade.OrderTypeId;
			command.Parameters[num++].Value = trade.PositionId;
			command.Parameters[num++].Value = trade.Comment;
			num2++;
		}
		// Any leftover rows are sent through a new command sized to num / 18 rows. The old command
		// can't be reused because its later parameters still hold values from the previous batch.
		// With 3 leftover trades, num is 54 and the new command has 3 rows. With exactly 10
		// trades, nothing runs inside the loop and all 10 go out here. With no trades, num is 0
		// and nothing is executed.
		if (num > 0)
		{
			SQLiteCommand sQLiteCommand = command;
			command = connection.CreateCommandN(num / 18, 18, text).WithTransaction(transaction);
			num2 = 0;
			while (num2 < command.Parameters.Count)
			{
				// Copies only the first num values, which all belong to the unsent trades.
				command.Parameters[num2].Value = sQLiteCommand.Parameters[num2].Value;
				num2++;
			}
			command.ExecuteNonQuery();
		}
	}

	private static List<Interval<DateTime>> GetRequestsIntervals(SQLiteConnection connection, SQLiteTransaction transaction)
	{
		List<Interval<DateTime>> list = new List<Interval<DateTime>>();
		// from and to are SQL keywords, so the column names must be quoted.
		string cmdText = $"SELECT \"{"from"}\", \"{"to"}\" FROM {"REQUEST"}";
		using (SQLiteCommand sQLiteCommand = connection.CreateCommand(cmdText).WithTransaction(transaction))
		{
			using SQLiteDataReader sQLiteDataReader = sQLiteCommand.ExecuteReader();
			foreach (DbDataRecord current in sQLiteDataReader)
			{
				// The columns are INTEGER, so the values come back as long and become UTC
				// DateTimes, matching how Load reads times.
				long ticks = (long)current["from"];
				long ticks2 = (long)current["to"];
				list.Add(new Interval<DateTime>(new DateTime(ticks, DateTimeKind.Utc), new DateTime(ticks2, DateTimeKind.Utc)));
			}
			return list;
		}
	}

	private static void SaveRequests(SQLiteConnection connection, SQLiteTransaction transaction, IEnumerable<Interval<DateTime>> intervals)
	{
		foreach (Interval<DateTime> interval in intervals)
		{
			// Writes one row per interval, with one command each.
			string cmdText = $"INSERT OR REPLACE INTO {"REQUEST"} (\"{"from"}\", \"{"to"}\") VALUES ({interval.From.Ticks}, {interval.To.Ticks})";
			SQLiteCommand sQLiteCommand = connection.CreateCommand(cmdText).WithTransaction(transaction);
			try
			{
				sQLiteCommand.ExecuteNonQuery();
			}
			finally
			{
				sQLiteCommand?.Dispose();
			}
		}
	}

	private static void DeleteRequests(SQLiteConnection connection, SQLiteTransaction transaction)
	{
		// Empties the whole REQUEST table. Save refills it right after, while Delete leaves it
		// empty.
		string cmdText = "DELETE FROM REQUEST";
		using SQLiteCommand command = connection.CreateCommand(cmdText).WithTransaction(transaction);
		command.ExecuteNonQuery();
	}
}
