/*
 * Orders table rows by group value, then by the sort column, then by item id. The constructor
 * copies the table's sort and group settings, so a comparer reflects the table only as it was when
 * built. Group header rows are compared by their GroupValue against the cell values of member
 * rows, and a header sorts just before the rows that share its value.
 */
using System;
using System.Collections.Generic;

namespace TradingPlatform.PresentationLayer.Renderers.Table
{
    internal class TableRowComparer : IComparer<TableRow>
    {
        readonly int sortIndex;
        readonly bool Asc;
        readonly bool GroupAsc;
        readonly int GroupIndex;
        readonly TableComparingType sortIndexColumType;
        readonly bool IntGroupIndex;

        public TableRowComparer(Table table)
        {
            sortIndex = table.sortIndex;
            Asc = table.Asc;
            GroupIndex = table.GroupIndex;
            GroupAsc = table.GroupAsc;

            // An Int grouping column is compared through each int's invariant string, so in
            // ascending order 10 sorts before 9, because "10" precedes "9" as text.
            IntGroupIndex = GroupIndex != -1 && table.ColumnDefinitions[GroupIndex].ColumnType == TableComparingType.Int;

            // With no sort column the type is set to String, but the sort step is skipped anyway.
            if (sortIndex != -1)
                sortIndexColumType = table.ColumnDefinitions[sortIndex].ColumnType;
            else
                sortIndexColumType = TableComparingType.String;
        }

        public int Compare(TableRow x, TableRow y)
        {
            double diffrence = 0;

            TableGroupRow rowX = x as TableGroupRow, rowY = y as TableGroupRow;
            // If either row is a group header, only group values are compared; two headers with
            // equal values compare as 0.
            if (rowX != null || rowY != null)
            {
                // Without grouping, header rows compare equal to every row.
                if (GroupIndex == -1)
                    return 0;

                var valueX = rowX != null ? rowX.GroupValue : IntGroupIndex ? ((int)x.cells[GroupIndex].Value).ToString(UiTranslator.InvInfo) : x.cells[GroupIndex].FormattedValue;
                var valueY = rowY != null ? rowY.GroupValue : IntGroupIndex ? ((int)y.cells[GroupIndex].Value).ToString(UiTranslator.InvInfo) : y.cells[GroupIndex].FormattedValue;

                diffrence = string.Compare(valueX, valueY);
                // On a tie the header goes first: header x against member y gives -1 and the
                // reverse gives 1, whatever GroupAsc is.
                if (diffrence == 0)
                {
                    if (rowX != null && rowY == null)
                        diffrence = -1;
                    else if (rowX == null && rowY != null)
                        diffrence = 1;
                }
                else if (!GroupAsc)
                    diffrence *= -1;

                return (int)diffrence;
            }

            // Member rows in different groups are ordered by group value alone, so only rows in
            // the same group reach the sort column.
            if (GroupIndex != -1)
            {
                if (IntGroupIndex)
                    diffrence = string.Compare(((int)x.cells[GroupIndex].Value).ToString(UiTranslator.InvInfo), ((int)y.cells[GroupIndex].Value).ToString(UiTranslator.InvInfo));
                else
                    diffrence = string.Compare(x.cells[GroupIndex].FormattedValue, y.cells[GroupIndex].FormattedValue);

                if (diffrence != 0)
                {
                    if (!GroupAsc)
                        diffrence *= -1;
                    return (int)diffrence;
                }
            }

            if (sortIndex != -1)
            {
                // Each case unboxes the cell Value as exactly the column's type, so the cells must
                // hold values of that type. Any other comparing type leaves the difference at 0.
                switch (sortIndexColumType)
                {
                    case TableComparingType.String:
                        diffrence = string.Compare(x.cells[sortIndex].FormattedValue, y.cells[sortIndex].FormattedValue);
                        break;
                    case TableComparingType.Double:
                        diffrence = ((double)x.cells[sortIndex].Value).CompareTo((double)y.cells[sortIndex].Value);
                        break;
                    case TableComparingType.Int:
                        diffrence = (int)x.cells[sortIndex].Value - (int)y.cells[sortIndex].Value;
                        break;
                    case TableComparingType.Long:
                        diffrence = (long)x.cells[sortIndex].Value - (long)y.cells[sortIndex].Value;
                        break;
                    case TableComparingType.DateTime:
                        diffrence = DateTime.Compare((DateTime)x.cells[sortIndex].Value, (DateTime)y.cells[sortIndex].Value);
                        break;
                    default:
                        break;
                }

                // Clamping to -1, 0 or 1 keeps the later int cast and sign flip in range; for
                // example, a Long difference of 5000000000 becomes 1.
                if (diffrence > 0)
                    diffrence = 1;
                else if (diffrence < 0)
                    diffrence = -1;

                if (!Asc)
                    diffrence *= -1;
            }

            // Ties, including every pair in the same group when no sort column is set, fall back
            // to an ordinal ItemId comparison. Asc does not reverse this step, and rows with
            // distinct ids never compare equal.
            if (diffrence == 0)
                diffrence = string.CompareOrdinal(x.item.ItemId, y.item.ItemId);

            return (int)diffrence;
        }
    }
}
