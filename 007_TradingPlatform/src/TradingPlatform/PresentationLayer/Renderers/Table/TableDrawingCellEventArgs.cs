/*
 * Carries what a cell-drawing handler needs: the table, the row item, the column index and cell,
 * and the font, string format and brush to draw with. It also says whether the row is selected.
 */
using System;
using System.Drawing;


namespace TradingPlatform.PresentationLayer.Renderers.Table
{
    public class TableDrawingCellEventArgs : EventArgs
    {
        public bool IsRowSelected;
        /// <summary>
        /// The constructor does not set Handled, so it starts false.
        /// </summary>
        public bool Handled;
        public TableCell cell;        
        public Table table;
        public TableItem tableItem;
        /// <summary>
        /// The -1 default is always replaced, because the constructor assigns columnIndex.
        /// </summary>
        public int columnIndex = -1;
        public Font Font;
        public StringFormat contentSF;
        public SolidBrush cellBrush;

        public TableDrawingCellEventArgs(Table table, TableItem rowItem, int columnIndex, TableCell cell, Font curFont, StringFormat contentSF, SolidBrush cellBrush, bool isRowSelected)
        {
            this.table = table;
            this.tableItem = rowItem;
            this.columnIndex = columnIndex;
            this.cell = cell;
            this.Font = curFont;
            this.contentSF = contentSF;
            this.cellBrush = cellBrush;
            this.IsRowSelected = isRowSelected;         
        }
    }
}
