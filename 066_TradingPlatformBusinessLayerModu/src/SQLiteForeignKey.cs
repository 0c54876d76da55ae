/*
 * Holds the parts of a table-level foreign key constraint and renders them as the SQL clause that
 * CreateTable appends after the columns.
 */
namespace TradingPlatform.BusinessLayer.Modules.Utilities.SQLite
{
	public class SQLiteForeignKey
	{
		private readonly string column;
		private readonly string referenceTable;
		private readonly string referenceTableColumn;
		private readonly string updateAction;
		private readonly string deleteAction;

		/// <summary>
		/// Both actions default to NO ACTION, and every value is placed into the clause unquoted,
		/// so the SQLiteConstraintAction strings fit directly.
		/// </summary>
		public SQLiteForeignKey(string column, string referenceTable, string referenceTableColumn,
			string updateAction = SQLiteConstraintAction.NO_ACTION, string deleteAction = SQLiteConstraintAction.NO_ACTION)
		{
			this.column = column;
			this.referenceTable = referenceTable;
			this.referenceTableColumn = referenceTableColumn;
			this.updateAction = updateAction;
			this.deleteAction = deleteAction;
		}

		public override string ToString()
		{
			return $"FOREIGN KEY ({column}) " +
				$"REFERENCES {referenceTable} ({referenceTableColumn}) " +
				$"ON UPDATE {updateAction} " +
				$"ON DELETE {deleteAction}";
		}
	}
}
