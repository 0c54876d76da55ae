using System.Collections.Generic;
using System.Data.SQLite;
using System.Linq;
using System.Text;

namespace TradingPlatform.BusinessLayer.Modules.Utilities.SQLite.Extensions
{
	public static class SQLiteConnectionExtensions
	{
		public static SQLiteCommand CreateCommand(this SQLiteConnection connection, string commandString)
		{
			var command = new SQLiteCommand(commandString, connection);

			return command;
		}

		/// <summary>
		/// The primary key definition comes first, then each column as its quoted name plus type,
		/// then the optional foreign key clause from its ToString. For example, columns {name:
		/// TEXT} on table t give "CREATE TABLE t (id INTEGER PRIMARY KEY AUTOINCREMENT NOT NULL ,
		/// 'name' TEXT);". At least one column is needed, since an empty dictionary leaves a
		/// dangling comma.
		/// </summary>
		public static SQLiteCommand CreateTable(this SQLiteConnection connection, string tableName,
			IDictionary<string, string> columns, SQLiteForeignKey foreignKey = null,
			string primaryKeyName = "id INTEGER PRIMARY KEY AUTOINCREMENT NOT NULL")
		{
			string columnString = string.Join(",", columns.Select(i => " '" + i.Key + "' " + i.Value));
			string createTableCommand = $"CREATE TABLE {tableName} ({primaryKeyName} ,{columnString}" +
				$"{(foreignKey == null ? string.Empty : $", {foreignKey}")});";

			var command = connection.CreateCommand(createTableCommand);

			return command;
		}

		/// <summary>
		/// Appends rowByCommand groups of argumentsCount placeholders to commandString, then adds
		/// one empty parameter per placeholder, to be filled in order. For example, 2 rows of 3
		/// give "(?,?,?),(?,?,?)" and 6 parameters.
		/// </summary>
		public static SQLiteCommand CreateCommandN(this SQLiteConnection connection, int rowByCommand,
			int argumentsCount, string commandString)
		{
			StringBuilder stringBuilder = new StringBuilder(commandString);
			for (int i = 0; i < rowByCommand; i++)
			{
				stringBuilder.Append("(");
				for (int j = 0; j < argumentsCount; j++)
				{
					stringBuilder.Append("?,");
				}
				stringBuilder.Remove(stringBuilder.Length - 1, 1).Append("),");
			}
			stringBuilder.Remove(stringBuilder.Length - 1, 1);
			SQLiteCommand command = connection.CreateCommand(stringBuilder.ToString());

			for (int i = 0; i < rowByCommand * argumentsCount; i++)
			{
				var parameter = new SQLiteParameter();
				command.Parameters.Add(parameter);
			}

			return command;
		}

		public static void SetVersion(this SQLiteConnection connection, SQLiteTransaction transaction, int version)
		{
			using (SQLiteCommand command = connection.SetVersion(version).WithTransaction(transaction))
			{
				command.ExecuteNonQuery();
			}
		}

		private static SQLiteCommand SetVersion(this SQLiteConnection connection, int version)
		{
			string commandString = $"PRAGMA user_version = {version}";
			var command = connection.CreateCommand(commandString);

			return command;
		}

		public static int GetVersion(this SQLiteConnection connection)
		{
			using (SQLiteCommand command = connection.CreateCommand("PRAGMA user_version"))
			{
				long version = (long)command.ExecuteScalar();
				return (int)version;
			}
		}

		public static SQLiteCommand CreateIndex(this SQLiteConnection connection, string indexName, string tableName,
			params string[] columns)
		{
			string commandString = $"CREATE INDEX {indexName} ON {tableName} " +
				$"({string.Join(",", columns.Select(c => "'" + c + "'"))})";

			var command = connection.CreateCommand(commandString);

			return command;
		}

		public static SQLiteCommand AddTableColumn(this SQLiteConnection connection, string tableName,
			string columnName, string columnType)
		{
			string commandString = $"ALTER TABLE {tableName} ADD {columnName} {columnType}";
			var command = connection.CreateCommand(commandString);

			return command;
		}

		public static SQLiteCommand DropTableColumn(this SQLiteConnection connection, string tableName,
			string columnName)
		{
			var command = connection.CreateCommand("ALTER TABLE " + tableName + " DROP COLUMN " + columnName);

			return command;
		}

		public static SQLiteCommand DropTableIfExists(this SQLiteConnection connection, string tableName)
		{
			string commandString = "DROP TABLE IF EXISTS " + tableName;
			var command = connection.CreateCommand(commandString);

			return command;
		}
	}
}
