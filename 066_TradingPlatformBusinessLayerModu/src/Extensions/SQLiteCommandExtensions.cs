/*
 * Sets a command's transaction and returns that same command, so the call can be chained.
 */
using System.Data.SQLite;

namespace TradingPlatform.BusinessLayer.Modules.Utilities.SQLite.Extensions
{
	public static class SQLiteCommandExtensions
	{
		public static SQLiteCommand WithTransaction(this SQLiteCommand command, SQLiteTransaction transaction)
		{
			command.Transaction = transaction;

			return command;
		}
	}
}
