/*
 * Holds the display state of one table row bound to a TableItem: one cell per column, colors with
 * cached brushes, visibility flags and dirty flags. The item reports changes through updateItem,
 * which only marks the row dirty and may request a resort. FillRowByItem later pulls each column's
 * value through GetCellValue, stores the formatted text and colors cells through ColorCells and
 * ApplyValue according to each column's colouring mode, then runs alerts and refreshes visibility.
 * Dispose undoes the links the constructor made and disposes the item or queues it for disposal.
 */
using System;
using System.Collections.Generic;
using System.Drawing;

namespace TradingPlatform.PresentationLayer.Renderers.Table
{
    public class TableRow : IItemListener
    {
        /// <summary>
        /// The setter caches a SolidBrush so painting does not allocate one per draw; Color.Empty
        /// sets BackColorBrush to null, so readers of the brush must handle null. Writing the
        /// public backColor field directly skips the brush update.
        /// </summary>
        public Color BackColor
        {
            get
            {
                return backColor;
            }
            set
            {
                // An unchanged color returns early, so no new brush is allocated.
                if (backColor == value)
                    return;

                backColor = value;

                if (value == Color.Empty)
                {
                    BackColorBrush = null;
                    return;
                }

                BackColorBrush = new SolidBrush(value);
            }
        }



        /// <summary>
        /// Same caching as BackColor, applied to ForeColorBrush.
        /// </summary>
        public Color ForeColor
        {
            get
            {
                return foreColor;
            }
            set
            {
                if (foreColor == value)
                    return;

                foreColor = value;

                if (value == Color.Empty)
                {
                    ForeColorBrush = null;
                    return;
                }

                ForeColorBrush = new SolidBrush(value);
            }
        }

        public Color backColor;
        public SolidBrush BackColorBrush;

        public Color foreColor;
        public SolidBrush ForeColorBrush;

        public bool Selectable;
        /// <summary>
        /// Every visibility flag starts true in the constructor; FillRowByItem overwrites Visible
        /// and VisibleByFiltering, and this class never changes VisibleByGrouping or
        /// VisibleBySearching.
        /// </summary>
        public bool Visible;
        public bool VisibleByGrouping;
        public bool VisibleBySearching;
        public bool VisibleByFiltering;
        public bool IsDisplayed;

        public List<TableCell> cells;

        /// <summary>
        /// updateItem sets both dirty flags together; nothing in this class clears them.
        /// </summary>
        public bool IsDirty;
        public bool IsInvisibleDirty;
        public bool SkipAlertFilter;

        public Rectangle DisplayRectangle;

        protected readonly Table table;

        public TableItem item;

        /// <summary>
        /// Sets only the defaults and the table reference, leaving cells and item null.
        /// </summary>
        protected TableRow(Table table)
        {
            this.Selectable = true;
            this.Visible = true;
            this.VisibleByGrouping = true;
            this.VisibleBySearching = true;
            this.VisibleByFiltering = true;
            this.table = table;
        }

        /// <summary>
        /// Links the row and the item both ways: the item's QuickTableRow points here and the row
        /// registers as the item's listener. One empty TableCell is created per table column at
        /// this moment, so cells.Count matches columns.Count only until the columns change.
        /// </summary>
        public TableRow(TableItem item, Table table) : this(table)
        {
            this.item = item;

            if (item != null)
            {
                TableItem i = item;
                i.QuickTableRow = this;
                if (i.CustomColoring)
                    i.ResetColors(null);
            }

            int CellsCount = table.columns.Count;
            this.cells = new List<TableCell>();

            for (int j = 0; j < CellsCount; ++j)
            {
                TableCell cell = new TableCell();
                cells.Add(cell);
            }

            item.AddListener(this);
        }

        /// <summary>
        /// Reverses the constructor's links. The item is flagged GoingToDispose before the listener
        /// is removed, and FillRowByItem returns early for flagged items. Disposal happens only
        /// when the table disposes items on remove; while drawing is suspended the item is added to
        /// table.itemsToDispose instead of being disposed at once.
        /// </summary>
        public void Dispose()
        {
            if (item != null)
            {
                item.QuickTableRow = null;

                if (table == null || table.DisposeItemOnRemove)
                    item.GoingToDispose = true;

                item.RemoveListener(this);

                if ((table == null || table.DisposeItemOnRemove) && item is IDisposable disposable)
                {
                    if (table.SuspendDrawing)
                        table.itemsToDispose.Add(disposable);
                    else
                        disposable.Dispose();
                }
            }
        }

        /// <summary>
        /// Fills nothing itself; it marks the row for a later refill and sets needResort only when
        /// AutoSort is on and SortIndex is not -1.
        /// </summary>
        public void updateItem(TableItem item)
        {
            IsDirty = true;
            IsInvisibleDirty = true;
            if (this.table.AutoSort && this.table.SortIndex != -1)
                this.table.needResort = true;
        }

        /// <summary>
        /// Returns without filling when the table has fewer columns than the row has cells.
        /// Otherwise it updates each visible, non-hidden column plus every index in
        /// forceUpdateColumns, and always checks alerts. Example: columns 0 and 2 visible, column 1
        /// hidden and forceUpdateColumns holding 1 gives the indexes {0, 1, 2}.
        /// </summary>
        public void FillRowByItem(TableItem item)
        {
            if (this.table.columns.Count < this.cells.Count)
                return;

            List<int> doUpdateColumns = new List<int>();
            for (int cellIndex = 0; cellIndex < cells.Count; cellIndex++)
            {
                if ((this.table.columns[cellIndex].visible && !this.table.columns[cellIndex].Hidden)
                    ||
                    this.table.forceUpdateColumns.Contains(cellIndex))
                    doUpdateColumns.Add(cellIndex);
            }

            this.FillRowByItem(item, doUpdateColumns.ToArray(), true);
        }

        /// <summary>
        /// With recolor false the comparison starts fresh: LastColoring is reset to 0, Constantly
        /// colors by the sign of value through ApplyValue, and Dynamically colors by direction
        /// against prevValue, so 10.5 after 10.0 gives the up colors and LastColoring 1. Results go
        /// to the cell's BackColor and ForeColor. With recolor true the stored LastColoring picks
        /// the colors again, and they go only to the Recover fields.
        /// </summary>
        public void ColorCells(int columnIndex, double value, double prevValue, bool recolor = false)
        {
            Color backColor = Color.Empty;
            Color foreColor = Color.Empty;

            if (recolor)
            #region recolor
            {
                if (this.table.columns[columnIndex].colouringMode == BusinessLayer.ColouringModes.Constantly)
                {
                    if (this.cells[columnIndex].LastColoring > 0)
                    {
                        backColor = this.table.columns[columnIndex].valueUpBackColor;
                        foreColor = this.table.columns[columnIndex].valueUpForeColor;
                    }
                    else if (this.cells[columnIndex].LastColoring < 0)
                    {
                        backColor = this.table.columns[columnIndex].valueDownBackColor;
                        foreColor = this.table.columns[columnIndex].valueDownForeColor;
                    }
                    else
                    {
                        // A LastColoring of 0 under Constantly means the last value was zero or
                        // the empty value, so ApplyValue recomputes the colors from value.
                        this.ApplyValue(this.cells[columnIndex], this.table.columns[columnIndex], value, out backColor, out foreColor);
                    }
                }
                else if (this.table.columns[columnIndex].colouringMode == BusinessLayer.ColouringModes.Dynamically)
                {
                    if (this.cells[columnIndex].LastColoring > 0)
                    {
                        backColor = this.table.columns[columnIndex].valueUpBackColor;
                        foreColor = this.table.columns[columnIndex].valueUpForeColor;
                    }
                    else if (this.cells[columnIndex].LastColoring < 0)
                    {
                        backColor = this.table.columns[columnIndex].valueDownBackColor;
                        foreColor = this.table.columns[columnIndex].valueDownForeColor;
                    }
                }
            }
            #endregion recolor
            else
            #region not recolor
            {
                this.cells[columnIndex].LastColoring = 0;

                if (this.table.columns[columnIndex].colouringMode == BusinessLayer.ColouringModes.Constantly)
                {
                    this.ApplyValue(this.cells[columnIndex], this.table.columns[columnIndex], value, out backColor, out foreColor);
                }
                else if (this.table.columns[columnIndex].colouringMode == BusinessLayer.ColouringModes.Dynamically)
                {
                    // Equal values set no colors, so the write step below leaves the cell's
                    // previous colors in place even though LastColoring is now 0.
                    if (value > prevValue)
                    {
                        backColor = this.table.columns[columnIndex].valueUpBackColor;
                        foreColor = this.table.columns[columnIndex].valueUpForeColor;
                        cells[columnIndex].ColoringOccured = 1;
                        cells[columnIndex].LastColoring = 1;
                    }
                    else if (value < prevValue)
                    {
                        backColor = this.table.columns[columnIndex].valueDownBackColor;
                        foreColor = this.table.columns[columnIndex].valueDownForeColor;
                        cells[columnIndex].ColoringOccured = 1;
                        cells[columnIndex].LastColoring = -1;
                    }
                }
            }
            #endregion not recolor

            if (recolor)
            {
                this.cells[columnIndex].BackColorRecover = backColor;
                this.cells[columnIndex].ForeColorRecover = foreColor;
            }
            else
            {
                // Empty results are not written, so only ApplyValue's own clearing can remove a
                // cell's colors.
                if (!backColor.IsEmpty)
                    this.cells[columnIndex].BackColor = backColor;

                if (!foreColor.IsEmpty)
                    this.cells[columnIndex].ForeColor = foreColor;
            }
        }

        /// <summary>
        /// Colors by sign, not by change: a positive value gives the up colors and LastColoring 1,
        /// a negative value gives the down colors and -1. Zero or the column's EmptyValue gives
        /// empty out colors, clears the cell's own colors and leaves LastColoring as it was, which
        /// is 0 on the non-recolor path.
        /// </summary>
        private void ApplyValue(TableCell cell, TableColumn column, double value, out Color backColor, out Color foreColor)
        {
            if (column.EmptyValue != value && value > 0.0)
            {
                backColor = column.valueUpBackColor;
                foreColor = column.valueUpForeColor;
                cell.LastColoring = 1;
            }
            else if (column.EmptyValue != value && value < 0.0)
            {
                backColor = column.valueDownBackColor;
                foreColor = column.valueDownForeColor;
                cell.LastColoring = -1;
            }
            else
            {
                backColor = Color.Empty;
                foreColor = Color.Empty;
                cell.BackColor = Color.Empty;
                cell.ForeColor = Color.Empty;
            }
        }

        /// <summary>
        /// Custom columns compute the value from this row and receive the offset; other columns ask
        /// the item by index, and the offset is not used. Both return the raw value and its
        /// formatted text.
        /// </summary>
        public (object, string) GetCellValue(int columnIndex, int offset = -1)
        {
            if (table.columns[columnIndex].IsCustom)
            {
                return ((TableColumnCustom)table.columns[columnIndex])
                    .GetCellValue(this, true, table.ShowUnit, offset);
            }

            return item.GetCellValue(columnIndex, true, table.ShowUnit);
        }

        /// <summary>
        /// Skips null items and items flagged GoingToDispose. Indexes at or past the column count
        /// are ignored. Any exception while handling one column skips only that column, keeping
        /// whatever was already stored for it.
        /// </summary>
        public void FillRowByItem(TableItem item, int[] columnsToUpdate, bool checkAlerts)
        {
            if (item == null)
                return;
            if (item.GoingToDispose)
                return;

            for (int i = 0; i < columnsToUpdate.Length; i++)
            {
                int columnIndex = columnsToUpdate[i];
                if (columnIndex < this.table.columns.Count)
                {
                    object value;
                    object prevValue = this.cells[columnIndex].Value;
                    try
                    {
                        (value, string formattedValue) = GetCellValue(columnIndex);

                        // Text longer than 32000 characters is cut to its first 32000.
                        if (formattedValue != null && formattedValue.Length > 32000)
                            formattedValue = formattedValue.Substring(0, 32000);

                        // Coloring is triggered by a change in the formatted text, not in the raw
                        // value, so a value change that formats the same text does not recolor.
                        bool mustColoring = formattedValue != cells[columnIndex].FormattedValue;

                        this.cells[columnIndex].FormattedValue = formattedValue;
                        this.cells[columnIndex].Value = value;

                        // While the cell's EmptyValue flag is set, this fill clears it, and under
                        // Dynamically the fill is not colored, so the first comparison happens on
                        // the next change.
                        if (this.cells[columnIndex].EmptyValue)
                        {
                            this.cells[columnIndex].EmptyValue = false;
                            if (this.table.columns[columnIndex].colouringMode == BusinessLayer.ColouringModes.Dynamically)
                                mustColoring = false;
                        }

                        if ((this.table.columns[columnIndex].colouringMode != BusinessLayer.ColouringModes.NoColouring) && mustColoring)
                        {
                            // These casts unbox, so the boxed value must be exactly the column's
                            // declared type; a mismatch throws InvalidCastException, which the
                            // catch turns into skipping the column. A null value counts as 0, and
                            // other column types are never colored.
                            switch (this.table.ColumnDefinitions[columnIndex].ColumnType)
                            {
                                case TableComparingType.Double:
                                    this.ColorCells(columnIndex, ((value == null) ? (0.0) : ((double)value)), ((prevValue == null) ? (0.0) : ((double)prevValue)));
                                    break;

                                case TableComparingType.Int:
                                    this.ColorCells(columnIndex, ((value == null) ? (0) : ((int)value)), ((prevValue == null) ? (0) : ((int)prevValue)));
                                    break;

                                case TableComparingType.Long:
                                    this.ColorCells(columnIndex, ((value == null) ? (0L) : ((long)value)), ((prevValue == null) ? (0L) : ((long)prevValue)));
                                    break;

                                default:
                                    break;
                            }
                        }
                    }
                    catch (Exception)
                    {
                        continue;
                    }
                }
            }

            if (checkAlerts)
            {
                this.table.alerts.CheckAlerts(item, this.table);

                // Visibility needs both item.Visible and AdditionVisibility; NeedUpdateInfo is
                // raised only when the value actually flips while drawing is not suspended.
                bool vis = item.Visible && item.AdditionVisibility;

                if (this.Visible != vis)
                    if (!this.table.SuspendDrawing)
                        this.table.NeedUpdateInfo = true;

                this.Visible = vis;
                this.VisibleByFiltering = item.FilterVisibility;
            }
        }


        /// <summary>
        /// Returns the item's text, or null for a row without an item.
        /// </summary>
        public override string ToString()
        {
            if (item != null)
                return item.ToString();
            return null;
        }
    }
}
