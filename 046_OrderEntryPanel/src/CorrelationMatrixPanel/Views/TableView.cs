/*
 * Projects the correlation Matrix into ColumnView and RowView objects for display, and into flat
 * cell lists and ExporterData for export. Its constructor subscribes to the matrix's column-added
 * event and the style helper's change event; it then raises OnElementAddeds with a column, a row
 * and the current values-position setting, or raises OnViewChanged. DrawTable rebuilds all columns
 * after an import as a triangle, with column i holding cells 0 to i. MatrixValuesPosition decides
 * which half of the mirrored matrix is used: Left keeps Dublicate cells, Right keeps Working
 * cells, and any other value keeps both.
 */
namespace CorrelationMatrixPanel.Views
{
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.PresentationLayer.Exporting;

    using global::CorrelationMatrixPanel.Model;

    using System;
    using System.Collections.Generic;
    using System.Linq;

    internal sealed class TableView
    {
        #region Global Variables & Properties
        private readonly Matrix matrix;
        private readonly CellStyleHelper helper;

        /// <summary>
        /// Subscribers receive the new column view, the matching row view and MatrixValuesPosition,
        /// so they can place values on the chosen side.
        /// </summary>
        internal event Action<ColumnView, RowView, string> OnElementAddeds;
        internal event EventHandler OnViewChanged;

        /// <summary>
        /// Code compares MatrixValuesPosition with these exact strings, so entries 0 and 1 act as
        /// Left and Right; renaming them changes the behaviour of GetData and the export.
        /// </summary>
        public static readonly string[] MATRIX_VALUES_POSITION_OPTIONS = { "Left", "Right (default)", "Mirrored" };
        private string matrixValuesPosition;
        public string MatrixValuesPosition
        {
            get => this.matrixValuesPosition;
            set
            {
                // Raises OnViewChanged even when the value is unchanged, which prompts listeners
                // to redraw.
                this.matrixValuesPosition = value;
                OnViewChanged?.Invoke(this, EventArgs.Empty);
            }
        }


        #endregion

        public TableView(Matrix mx, CellStyleHelper styleHelper)
        {
            this.matrix = mx;
            this.helper = styleHelper;

            this.matrix.OnColumnAdded += this.Matrix_OnColumnAdded;
            this.helper.OnCellStyleChanged += this.TableCellStyle_Changed;

            // Defaults to entry 1, "Right (default)". It is set on the field so that no event
            // fires during construction.
            this.matrixValuesPosition = MATRIX_VALUES_POSITION_OPTIONS[1];
        }   

        private void TableCellStyle_Changed(object sender, EventArgs e)
        {
            // The helper is passed on as sender together with its CellStyleHelperEventArgs, so
            // listeners can check which style part changed.
            this.OnViewChanged.Invoke(sender, e);
        }      

        private void Matrix_OnColumnAdded(string columnName, string columnId)
        {
            // The column is found by name, so duplicate column names resolve to the first match.
            var col = this.matrix.Columns.Find(c => c.Name == columnName);
            var colIndex = this.matrix.Columns.IndexOf(col);
            ColumnView cv = new ColumnView(columnName, columnId, this.helper.GetHeaderStyle());
            RowView rv = new RowView(columnName, columnId, this.helper.GetHeaderStyle());

            // The column view mirrors every cell of the new column and keeps each cell's state.
            for(int i = 0; i < col.Cells.Count; i++)
            {
                cv.Cells.Add(new CellView() { RowIndex = i, ColumnIndex = colIndex, Type = col.Cells[i].State });
            }

            // The row view collects, from each column, the cell whose slave symbol matches the new
            // column name; every column is expected to hold such a cell, because c is used
            // directly.
            for (int i = 0; i < matrix.Columns.Count;i++)
            {
                var c = matrix.Columns[i].Cells.Find(c => c.SlaveHistoricalData.Symbol.Name == columnName);
                var cIndex = matrix.Columns[i].Cells.IndexOf(c);
                
                rv.Cells.Add(new CellView() { RowIndex = cIndex, ColumnIndex = i, Type = c.State });
            }

            this.OnElementAddeds?.Invoke(cv, rv, this.MatrixValuesPosition);
        }

        /// <summary>
        /// Draws matrix after import.
        /// </summary>
        internal void DrawTable()
        {
            for (int i = 0; i < matrix.Columns.Count; i++)
            {
                Column columnModel = matrix.Columns[i];
                ColumnView cv = new ColumnView(columnModel.Name, columnModel.Id, this.helper.GetHeaderStyle());
                RowView rv = new RowView(columnModel.Name, columnModel.Id, this.helper.GetHeaderStyle());

                // Only the first i + 1 cells are taken, so column i needs at least that many
                // cells; for i = 2 these are rows 0, 1 and 2.
                for (int j = 0; j < i + 1; j++)
                {
                    cv.Cells.Add(new CellView() { RowIndex = j, ColumnIndex = i, Type = columnModel.Cells[j].State });
                }

                // The row for column i is built from columns 0 to i, each giving its cell for this
                // column's symbol, which mirrors the column triangle.
                var rows = matrix.Columns.Take(i + 1).ToList();
                for(int j = 0;j < rows.Count;j++)
                {
                    var c = rows[j].Cells.Find(c => c.SlaveHistoricalData.Symbol.Name == columnModel.Symbol.Name);
                    var cIndex = rows[j].Cells.IndexOf(c);
                    
                    rv.Cells.Add(new CellView() { RowIndex = cIndex, ColumnIndex = i, Type = c.State});
                }

                this.OnElementAddeds?.Invoke(cv, rv, this.MatrixValuesPosition);
            }
        }

        /// <summary>
        /// Gets data from matrix columns to export.
        /// </summary>
        internal IEnumerable<CellView> GetData()
        {
            List<CellView> cvList = new List<CellView>();
            foreach (var currCol in this.matrix.Columns)
            {
                foreach (var currCell in currCol.Cells)
                {
                    // Diagonal cells are never returned; with Mirrored or any unknown setting,
                    // every other cell is kept.
                    if (currCell.State == CellState.Diagonal)
                    {
                        continue;
                    }
                    if (this.MatrixValuesPosition == MATRIX_VALUES_POSITION_OPTIONS[0] && currCell.State != CellState.Dublicate)
                    {
                        continue;
                    }
                    if (this.MatrixValuesPosition == MATRIX_VALUES_POSITION_OPTIONS[1] && currCell.State != CellState.Working)
                    {
                        continue;
                    }

                    // Indexes come from IndexOf on the live lists, and Text uses the current
                    // culture's number format, unlike the invariant CSS colors.
                    cvList.Add(new CellView()
                    {
                        ColumnIndex = this.matrix.Columns.IndexOf(currCol),
                        RowIndex = currCol.Cells.IndexOf(currCell),
                        Style = this.helper.GetLevelStyle(currCell.Value),
                        Text = currCell.Value.ToString(),
                        TooltipText = loc._(currCell.TooltipText),
                        Type = currCell.State
                    });
                }
            }
            return cvList;
        }

        /// <summary>
        /// Gets matrix data to export.
        /// </summary>
        /// <returns>Data to export.</returns>
        internal ExporterData GetExportMatrixData()
        {
            ExporterData data = new ExporterData();
            // The first header is a fixed "Symbol" label, followed by one header per matrix column
            // symbol, so the grid is square plus one label column.
            data.Columns.Add(new ExporterColumn() { Header = "Symbol", Visible = true, ColumnValueType = ColumnValueType.String });
            foreach (var column in this.matrix.Columns)
                data.Columns.Add(new ExporterColumn() { Header = column.Symbol.Name, Visible = true, ColumnValueType = ColumnValueType.String });

            for (int i = 0; i < this.matrix.Columns.Count; i++)
            {
                var rowData = new ExporterRow();
                // Each exported row is one matrix column: its symbol comes first, then that
                // column's cells in order.
                rowData.Cells.Add(new ExporterCell() { Value = this.matrix.Columns[i].Symbol, FormattedValue = this.matrix.Columns[i].Symbol.Name });

                for (int j = 0; j < this.matrix.Columns[i].Cells.Count; j++)
                {
                    var currCell = matrix.Columns[i].Cells[j];
                    var exportCell = new ExporterCell() { Value = currCell.Value, FormattedValue = currCell.Value.ToString() };
                    // Here the hidden half is blanked instead of skipped, so every row keeps its
                    // width. Left blanks Working cells, Right blanks Dublicate cells, and diagonal
                    // cells are always exported.
                    if ((this.MatrixValuesPosition == MATRIX_VALUES_POSITION_OPTIONS[0] && currCell.State == CellState.Working) ||
                        (this.MatrixValuesPosition == MATRIX_VALUES_POSITION_OPTIONS[1] && currCell.State == CellState.Dublicate))
                    {
                        exportCell.Value = string.Empty;
                        exportCell.FormattedValue = string.Empty;
                    }
                    rowData.Cells.Add(exportCell);
                }
                data.Rows.Add(rowData);
            }
            return data;
        }
    }
}
