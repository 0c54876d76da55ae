/*
 * Draws one column's total text into a cell. It skips hidden columns, columns with totals
 * disabled, and columns with empty total text. It applies filter colors when the numeric total
 * qualifies.
 */
using System.Drawing;
using TradingPlatform.BusinessLayer;
using 냤;

namespace 너
{
    class TotalCellPainter
    {
        public void Draw(Graphics graphics, DOMColumns.DOMColumnBase column, Rectangle bounds, Brush defaultBrush, Font font, StringFormat defaultFormat) {
            if (!column.Visible) {
                return;
            }
            if (!column.EnabledTotal) {
                return;
            }
            string totalText = column.TotalText;
            if (string.IsNullOrEmpty(totalText)) {
                return;
            }
            Brush item = defaultBrush;
            Brush item2 = null;
            double totalValue = column.TotalValue;
            // A NaN total keeps the default brush with no background. The ">=" filter is checked
            // first. Example: with a filter of 1000 and a "less" filter of 10, a total of 5 uses
            // the "less" brushes and 1500 uses the ">=" brushes.
            if (!double.IsNaN(totalValue)) {
                if (column.UseTotalFilter && totalValue >= column.TotalFilterValue) {
                    item = column.TotalFilterTextBrush;
                    item2 = column.TotalFilterBackBrush;
                }
                else if (column.UseTotalFilterLess && totalValue < column.TotalFilterLessValue) {
                    item = column.TotalFilterLessTextBrush;
                    item2 = column.TotalFilterLessBackBrush;
                }
            }
            if (item2 != null) {
                graphics.FillRectangle(item2, bounds);
            }
            // The column's own alignment overrides the row's default format.
            graphics.DrawString(totalText, font, item, bounds, column.TotalAlignment ?? defaultFormat);
        }
    }
}
