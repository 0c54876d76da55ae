/*
 * Signature for a migration step run on an open connection inside a transaction.
 */
using System.Data.SQLite;

namespace TradingPlatform.BusinessLayer.Modules.Utilities.SQLite
{
	public delegate void MigrationAction(SQLiteConnection connection, SQLiteTransaction transaction);
}
