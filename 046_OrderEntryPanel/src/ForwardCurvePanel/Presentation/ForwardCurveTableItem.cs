/*
 * Represents a table row with an Index column followed by 350 string columns named 0 to 349;
 * callers write cell text directly into BufferValue. The column definitions are built once in the
 * static constructor and shared by every row.
 */
using System;
using System.Collections.Generic;
using TradingPlatform.PresentationLayer;
using TradingPlatform.PresentationLayer.Renderers.Table;

namespace ForwardCurvePanel.Presentation
{
    public class ForwardCurveTableItem : TableItem
    {
        public const int BUFFER_SIZE = 350;
        public const int PREFERED_COLUMN_WIDTH = 80;

        static List<TableColumnDefinition> columnsDefinition;

        public int Index { get; private set; }

        public string[] BufferValue = new string[BUFFER_SIZE];

        static ForwardCurveTableItem()
        {
            columnsDefinition = new List<TableColumnDefinition>();
            columnsDefinition.Add(new TableColumnDefinition("Index", TableComparingType.Integer));
            for (int i = 0; i < BUFFER_SIZE; i++)
            {
                columnsDefinition.Add(new TableColumnDefinition(i.ToString(), TableComparingType.String, PREFERED_COLUMN_WIDTH));
            }

            // Widens only the Index column to 200; the other columns use the preferred width of
            // 80.
            columnsDefinition[0].Width = 200;
        }

        public ForwardCurveTableItem(int index)
        {
            Index = index;
        }

        public override List<TableColumnDefinition> ColumnsDefinition
        {
            get
            {
                return columnsDefinition;
            }
        }

        public override (object value, string formatted) GetCellValue(int columnIndex, bool RequireFormattedValue = true, bool showUnit = true)
        {
            // Column 0 shows the row index, which compares as an integer.
            if (columnIndex == 0)
                return (Index, Index.ToString());

            string val = string.Empty;
            // Any other column index reads BufferValue at that same index, and an index at or past
            // BUFFER_SIZE gives an empty string; the raw and formatted values are the same text.
            if (columnIndex >= 0 && columnIndex < BUFFER_SIZE)
                val = BufferValue[columnIndex];

            return (val, val);
        }
    }
}
