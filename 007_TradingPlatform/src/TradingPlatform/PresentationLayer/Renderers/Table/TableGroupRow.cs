/*
 * A group header row that owns the rows sharing one GroupValue and shows or hides them. Changing
 * Expanded pushes the new state into each child's VisibleByGrouping. The row starts collapsed,
 * with one empty cell per column the table has at construction.
 */
using System.Collections.Generic;

namespace TradingPlatform.PresentationLayer.Renderers.Table
{
    public class TableGroupRow : TableRow
    {
        public readonly List<TableRow> ChildRows;
        bool expanded;
        public string GroupValue;

        public bool Expanded
        {
            get
            {
                return expanded;
            }
            private set
            {
                // When the value is unchanged the setter returns early, so repeated Expand or
                // Collapse calls leave the children untouched.
                if (expanded == value)
                    return;

                expanded = value;
                for (var i = 0; i < ChildRows.Count; i++)
                    ChildRows[i].VisibleByGrouping = expanded;
            }
        }

        public TableGroupRow(Table table) : base(table)
        {
            ChildRows = new List<TableRow>();
            // The cell count is fixed here; columns added later are not reflected in this row's
            // cells.
            int columnsCount = table.columns.Count;
            cells = new List<TableCell>();
            for (int i = 0; i < columnsCount; i++)
                cells.Add(new TableCell());
        }

        public void Expand()
        {
            Expanded = true;
        }

        public void Collapse()
        {
            Expanded = false;
        }

        public void Toggle()
        {
            Expanded = !Expanded;
        }

        public override string ToString()
        {
            return GroupValue;
        }

    }
}
