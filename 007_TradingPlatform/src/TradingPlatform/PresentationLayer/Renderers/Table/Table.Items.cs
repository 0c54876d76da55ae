using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Timers;
using EmulatorBasedHelper.Helpers;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Renderers;
using Timer = System.Timers.Timer;

namespace TradingPlatform.PresentationLayer.Renderers.Table
{
    /// <summary>
    /// Base UI component for trading/monitoring apps.
    /// Displays dynamic rows/columns, with live update, sorting, selection, editing, and rich event hooks.
    /// </summary>
    public partial class Table : BackgroundRenderer, IDisposable, ICustomizable, IColumnDefinitionProvider
    {
        /// <summary>
        /// Gets the copy of the selected items of certain type.
        /// </summary>
        public List<T> GetSelectedItems<T>(Predicate<T> predicate = null)
        {
            // Runs without the rows lock. Returns null when SelectedItems is null, and the cast
            // throws if any selected data object is not a T. A null predicate keeps every item.
            return SelectedItems?.Select(a => a.DataObject).Cast<T>().Where(b => predicate?.Invoke(b) ?? true).ToList();
        }

        /// <summary>
        /// Gets the copy of the all items of certain type.
        /// </summary>
        public List<T> GetItems<T>(Predicate<T> predicate = null)
        {
            lock (rows)
            {
                // Group rows are skipped because they carry no data object of the item type. The
                // list is built inside the lock, so callers get a snapshot that later row changes
                // do not touch.
                return RowsArray?.Where(a => !(a is TableGroupRow)).Select(a => a.item.DataObject).Cast<T>().Where(b => predicate?.Invoke(b) ?? true).ToList();
            }
        }

        /// <summary>
        /// Gets the copy of the all rows of certain type.
        /// </summary>
        public List<TableRow> GetRows<T>(Predicate<T> predicate = null)
        {
            lock (rows)
            {
                // Unlike GetItems, group rows are not filtered out here, so the predicate's cast
                // to T runs on every row, group rows included. T is the rows' item type (the panels
                // ask for their table item classes), not the item's data object.
                return RowsArray?.Where(a => predicate?.Invoke((T)(object)a.item) ?? true).ToList();
            }
        }

        /// <summary>
        /// Gets the copy of the all table items of certain type.
        /// </summary>
        public List<T> GetTableItems<T>(Predicate<T> predicate = null)
        {
            lock (rows)
            {
                // Casts the TableItem itself, not its DataObject, so T must be the item class used
                // for the rows.
                return RowsArray?.Where(a => !(a is TableGroupRow)).Select(a => a.item).Cast<T>().Where(b => predicate?.Invoke(b) ?? true).ToList();
            }
        }

        /// <summary>
        /// Remove all rows of certain type.
        /// </summary>
        public void RemoveTableItems<T>(Predicate<T> predicate) where T : TableItem
        {
            lock (rows)
            {
                try
                {
                    // Checks the rows collection rather than RowsArray, so an empty table returns
                    // before any filtering or drawing suspension.
                    if (!rows.Any()) return;
                    // The matches are copied to an array first because RemoveItem changes the rows
                    // while the loop runs. A null predicate removes every non-group row.
                    var items = RowsArray?.Where(a => !(a is TableGroupRow)).Select(a => a.item).Cast<T>().Where(b => predicate?.Invoke(b) ?? true).ToArray();
                    if (!items.Any()) return;
                    // Drawing stays suspended for the whole batch so the table is not redrawn once
                    // per removed item.
                    this.SuspendDrawing = true;
                    foreach (var item in items)
                    {
                        // If RemoveItem throws, the catch below logs the error but SuspendDrawing
                        // stays true and IsDirty is not set.
                        this.RemoveItem(item.ItemId);
                    }
                    this.SuspendDrawing = false;
                    IsDirty = true;
                }
                catch (Exception exception)
                {
                    Core.Instance.Loggers.Log(exception);
                }
            }
        }

        /// <summary>
        /// Raises the 'header context menu ready' event.
        /// </summary>
        protected void CallHeaderContextMenuReady(Plugins.NativeContextMenu nativeContextMenu)
        {
            this.HeaderContextMenuReady?.Invoke(nativeContextMenu);
        }

        /// <summary>
        /// Add column dynamically
        /// </summary>
        public void AddCustomColumn(TableColumnCustom column)
        {
            // The new column is appended at the end. ReloadColumnDefinition relies on this, since
            // it reads definitions for indices past the old count.
            this.columns.Add(column);
            this.ReloadColumnDefinition();
        }

        /// <summary>
        /// Remove column dynamically
        /// </summary>
        public void RemoveCustomColumn(TableColumnCustom column)
        {
            // The column's definition is removed at the same position, so the definitions stay
            // aligned with the remaining columns.
            int index = this.columns.IndexOf(column);
            if (this.columns.Remove(column) && index < this.ColumnDefinitions.Length)
                this.ColumnDefinitions = this.ColumnDefinitions.Where((d, i) => i != index).ToArray();
            this.ReloadColumnDefinition();
        }

        /// <summary>
        /// Prepares Normalize TablesRows using Columns.
        /// </summary>
        private void PrepareColumnsRows()
        {
            int columnCount = this.columns.Count;
            // Each row's cell list is padded with empty cells or trimmed from the end until it
            // matches the column count. For example, with 5 columns a row of 3 cells gains 2 and a
            // row of 7 loses its last 2.
            for (int i = 0; i < this._rowsArray.Count; i++)
            {
                var row = this._rowsArray[i];
                if (row.cells.Count < columnCount)
                {
                    int diff = columnCount - row.cells.Count;
                    for (int j = 0; j < diff; j++)
                        row.cells.Add(new TableCell());
                }
                else if (row.cells.Count > columnCount)
                {
                    int diff = row.cells.Count - columnCount;
                    for (int j = 0; j < diff; j++)
                        row.cells.RemoveAt(row.cells.Count - 1);
                }
            }

        }

        /// <summary>
        /// Prepares and recalculates table's column definitions for optimized UI display.
        /// <para>
        /// This method ensures the table has the correct number of column definitions to match
        /// the current number of data columns. If custom columns were added, their definitions
        /// are merged with the existing ones. After updating columns, the method applies several
        /// post-processing steps to prepare the table for rendering or interaction:
        /// <list type="bullet">
        /// <item>Updates cell coloring based on columns</item>
        /// <item>Updates sorted columns</item>
        /// <item>Updates forced update columns</item>
        /// <item>Updates header context menu</item>
        /// <item>Triggers repaint of cells</item>
        /// <item>Validates autosize and set dirty flag</item>
        /// </list>
        /// </para>
        /// </summary>
        private void ReloadColumnDefinition()
        {
            try
            {
                // Cells are brought in line with the columns first, so the coloring and sorting
                // steps below index cells by the new column count.
                this.PrepareColumnsRows();

                // Calc new columns count
                int columnCount = this.columns.Count;

                // User specified more items
                if (this.ColumnDefinitions.Length < columnCount)
                {
                    // Cut Definitions to columnCount
                    if (this.ColumnDefinitions.Length > columnCount)
                    {
                        // This branch never runs, because the outer check already requires Length
                        // to be below columnCount.
                        this.ColumnDefinitions = this.ColumnDefinitions.Take(columnCount).ToArray();
                    }
                    // Add Custom Columns
                    else
                    {
                        var newColumnDefinitions = new List<TableColumnDefinition>(ColumnDefinitions);

                        // Every column from the old definition count onward is cast to
                        // TableCustomColumn. A plain column at those positions throws here, and
                        // the empty catch below swallows it, so the later refresh steps are
                        // skipped.
                        for (int i = this.ColumnDefinitions.Length; i < columnCount; i++)
                        {
                            var item = (TableColumnCustom)this.columns[i];
                            newColumnDefinitions.Add(item.ColumnDefinition);
                        }

                        this.ColumnDefinitions = newColumnDefinitions.ToArray();
                    }
                }

                // Indices are recomputed after the definitions change, so each column's index
                // matches its current position in the list.
                this.columns.ForEach(a => a.RecalIndex());
                this.ColorColumns();
                this.UpdateSortedColumns();
                this.UpdateForceUpdateColumns();
                this.UpdateHeaderContextMenu();
                this.IsDirty = true;

                // With Autosize on, the autosize flag is cleared, and with it off the flag is set.
                this.isAutoSizeDirty = !Autosize;
            }
            catch
            {

            }
        }

        /// <summary>
        /// Gets or sets the overlay info label specified by the user.
        /// </summary>
        public string InfoLabel { get => this.infoLabel; set => this.infoLabel = value; }

        /// <summary>
        /// Draws info overlay label if set.
        /// </summary>
        private void DrawInfoLabel(Graphics gr)
        {
            try
            {
                // The label is drawn only while the tick counter is positive. Text and size are
                // measured fresh on every frame.
                if (this.InfoLabelTickCounter > 0)
                {
                    var labelText = this.InfoLabel;
                    // The width is the measured text width plus 20 pixels of padding. The height
                    // stays fixed at 20 and the left-top corner at 20,30.
                    int labelWidth = (int)gr.MeasureString(labelText, this.Font).Width + 20;
                    var labelRect = new Rectangle(20, 30, labelWidth, 20);
                    // A new brush is created on every draw and never disposed.
                    gr.FillRectangle(new SolidBrush(Plugins.Application.Instance.Themes.SelectedTheme.AccentColor), labelRect);
                    gr.DrawString(labelText, Font, new SolidBrush(Plugins.Application.Instance.Themes.SelectedTheme.PrimaryTextColor), labelRect, StringFormatCenterCenter);
                }
            }
            catch
            {
            }
        }
        #region Custom Methods

        /// <summary>
        /// Maps internal comparison type enum to .NET Type for sorting/formatting purposes.
        /// </summary>
        internal static Type GetSortProperty(TableComparingType type)
        {
            switch (type)
            {
                case TableComparingType.String:
                    return typeof(string);
                case TableComparingType.Int:
                    return typeof(int);
                case TableComparingType.Double:
                    return typeof(double);
                case TableComparingType.Long:
                    return typeof(long);
                case TableComparingType.DateTime:
                    return typeof(DateTime);
                default:
                    // Any comparison type without its own case falls back to object.
                    return typeof(object);
            }
        }

        /// <summary>
        /// Marks table as dirty to trigger redraw next render frame.
        /// </summary>
        private void RepaintCells()
        {
            this.IsDirty = true;
        }

        /// <summary>
        /// Returns alert for filtering etc.
        /// </summary>
        private AlertBase CreateNewAlertHandler()
        {
            // The search settings are reset before the shared searchAlert instance is returned, so
            // each caller gets that same object in its default state.
            this.DefaultSearchSettings();
            return this.searchAlert;
        }

        /// <summary>
        /// Handles expand-all context menu click event.
        /// </summary>
        private void HeaderExpandAllClicked(Plugins.NativeMenuItem nativeMenuItem)
        {
            this.ExpandAll();
        }

        /// <summary>
        /// Handles collapse-all context menu click event.
        /// </summary>
        private void HeaderCollapseAllClicked(Plugins.NativeMenuItem nativeMenuItem)
        {
            this.CollapseAll();
        }

        /// <summary>
        /// Handles user-builtin context menu click event.
        /// </summary>
        private void ButtonHeaderPluginMenuClicked(Plugins.NativeMenuItem nativeMenuItem)
        {
            this.OnSettingsContextMenuClick?.Invoke();
        }
        #endregion

        /// <summary>
        /// Used for up/down scroll in quick tables.
        /// </summary>
        public class QuickTableScrollingParams
        {
            public bool Up;
            /// <summary>
            /// A before-scrolling handler can set this to mark the scroll as already handled.
            /// </summary>
            public bool Processed;

            public QuickTableScrollingParams(bool up)
            {
                this.Up = up;
            }
        }

        public delegate void AmountChangeHandler(string newAmountText, bool hasFilter, string filterStr);

        public delegate void ButtonClickedItemHandler(TableItem item, int index);

        /// <summary>
        /// Clicks checkbox in header event.
        /// </summary>
        public delegate void ClickCheckBoxInHeaderHandler(object sender, int columnIndex);

        public delegate void DrawCellHandler(Graphics gr, TableDrawingCellEventArgs ev);

        public delegate void EditItemHandler(object sender, TableItem item, int index, object value, int comboIndex);

        public delegate string FormatGroupValueHandler(string groupValue);

        public delegate void ItemMouseDoubleClickHandler(TableItem item);

        public delegate Plugins.NativeCursors ProcessCursorHandler(Table table, Point pt, Plugins.NativeCursors cur, TableHitTestInfo info);

        public delegate void QuickTableBeforeScrollingHandler(object sender, QuickTableScrollingParams ev);

        public delegate void TablePaintRowHandler(Graphics gr, TableRow row, bool selected);

        public delegate void TableRowHandler(TableRow row);
    }
}
