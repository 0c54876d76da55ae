/*
 * String constants for column type names and for foreign key ON UPDATE and ON DELETE actions,
 * spelled exactly as they are placed into generated SQL.
 */
namespace TradingPlatform.BusinessLayer.Modules.Utilities.SQLite
{
	public static class SQLiteType
	{
		public const string INT = "INTEGER";
		public const string BIGINT = "BIGINT";
		public const string DOUBLE = "DOUBLE";
		public const string VARCHAR_100 = "VARCHAR(100)";
		public const string BOOLEAN = "BOOLEAN";
		public const string TEXT = "TEXT";
	}

	public static class SQLiteConstraintAction
	{
		public const string SET_NULL = "SET NULL";
		public const string SET_DEFAULT = "SET DEFAULT";
		public const string RESTRICT = "RESTRICT";
		public const string NO_ACTION = "NO ACTION";
		public const string CASCADE = "CASCADE";
	}
}
