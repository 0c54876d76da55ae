/*
 * A user-added column: it marks itself as custom and gets an "Input" definition that compares as
 * double and is flagged as an indicator column. Menu index 100000 places it after any column with
 * a lower menu index.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Table
{
	using System;

	public class TableColumnCustom : TableColumn
    {
        public TableColumnCustom(Table table) : base(table, null)
        {
            IsCustom = true;
            ColumnDefinition = new TableColumnDefinition(
                "Input", TableComparingType.Double, 70, true, false)
            {
                lsIndicatorColumn = true,
            };
            MenuIndex = 100_000;
        }

        /// <summary>
        /// Returns null and an empty string unless a subclass overrides it.
        /// </summary>
        public virtual (object, string) GetCellValue(TableRow row, bool RequireFormattedValue = true, bool showUnit = true, int offset = 0)
        {
            return (null, string.Empty);
        }
    }
}
