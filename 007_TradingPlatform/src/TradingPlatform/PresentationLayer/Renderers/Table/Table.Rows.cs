/*
 * Maintains the table's rows and answers hit tests against its header, scrollbars, columns and
 * rows. AddItem and RemoveItem keep three structures in step under one lock: the ordered rows
 * list, the rowsLocker dictionary from item id to row, and, while a grouping column is set
 * (fGroupIndex not -1), the groupRows map from group key to group header row. Adding can evict a
 * row to honour RowsLimit, and keeps a sticky row's scroll position in step with insertions.
 * Changes are not drawn at once: they mark the background dirty so the next render repaints.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Threading;
using TradingPlatform.BusinessLayer;

#nullable disable
namespace TradingPlatform.PresentationLayer.Renderers.Table;
public partial class Table : BackgroundRenderer, IDisposable, ICustomizable, IColumnDefinitionProvider
{
  /// <summary>
  /// Zone and indexes are filled in stages: header first, otherwise the vertical scrollbar, then
  /// the horizontal scrollbar, which is checked even after a header match and can override it. Any
  /// exception is swallowed and the partly filled result is returned.
  /// </summary>
  public TableHitTestInfo HitTest(Point pt)
  {
    TableHitTestInfo tableHitTestInfo = new TableHitTestInfo();
    try
    {
      if (this.headerDisplayRectangle.Contains(pt))
      {
        tableHitTestInfo.Zone = TableZone.Header;
        for (int index = 0; index < this._columns.Count; ++index)
        {
          // Every matching column overwrites the previous match. A point within 3 px of a column's
          // right edge is a resize grip. For example, with the right edge at 200, X = 198 gives
          // HeaderGrid.
          if (this.columns[index].visible && !this.columns[index].Hidden && this._columns[index].HeaderDisplayRect.Contains(pt))
          {
            tableHitTestInfo.ColumnIndex = index;
            if (this.columns[index].FilterRect.Contains(pt))
              tableHitTestInfo.Zone = TableZone.HeaderFilter;
            else if (Math.Abs(this.columns[index].HeaderDisplayRect.Right - pt.X) <= 3)
              tableHitTestInfo.Zone = TableZone.HeaderGrid;
            else if (Math.Abs(this.columns[index].HeaderDisplayRect.Left - pt.X) <= 3 && index != this.freezedColumnIndex)
            {
              tableHitTestInfo.Zone = TableZone.HeaderGrid;
              TableColumn column = this.GetPreviousVisibleColumn(this.columns[index], TableRowType.Visible);
              if (column != null)
                tableHitTestInfo.ColumnIndex = column.Index;
            }
          }
        }
      }
      else if (this.isVerticalScrollVisible && !this.HideScrollBar)
      {
        if (this.ScrollVThumb.Contains(pt))
          tableHitTestInfo.Zone = TableZone.VerticalScrollActiveZone;
        else if (this.ScrollV.Contains(pt))
          tableHitTestInfo.Zone = TableZone.VerticalScroll;
      }
      if (this._isContentHorisontalScrollbarVisible && !this.HideScrollBar)
      {
        if (this.ScrollHThumb.Contains(pt))
          tableHitTestInfo.Zone = TableZone.HorizontalScrollActiveZone;
        else if (this.ScrollH.Contains(pt))
          tableHitTestInfo.Zone = TableZone.HorizontalScroll;
      }
      // Columns are matched by X alone here, so a point in the body still gets a column index.
      if (tableHitTestInfo.Zone == TableZone.Table)
      {
        for (int index = 0; index < this._columns.Count; ++index)
        {
          if (this.columns[index].visible && !this.columns[index].Hidden && pt.X >= this._columns[index].HeaderDisplayRect.Left && pt.X <= this._columns[index].HeaderDisplayRect.Right)
          {
            tableHitTestInfo.ColumnIndex = index;
            if (this.resizeColumnType == TableResizeColumnType.Grid && Math.Abs(pt.X - this._columns[index].HeaderDisplayRect.Right) < 4)
            {
              tableHitTestInfo.Zone = TableZone.Grid;
              break;
            }
            break;
          }
        }
        // Rows above the scrolled start are skipped, and only rows visible by filter, grouping and
        // search can be hit.
        for (int index = this.GetFirstScrolledRow(); index < this.rows.Count; ++index)
        {
          if (this.rows[index].Visible && this.rows[index].VisibleByGrouping && this.rows[index].VisibleBySearching && this.rows[index].DisplayRectangle.Contains(pt))
          {
            tableHitTestInfo.RowIndex = index;
            tableHitTestInfo.GroupedRow = this.rows[index] is TableGroupRow;
            break;
          }
        }
      }
    }
    catch
    {
    }
    return tableHitTestInfo;
  }

  /// <summary>
  /// Walks sortedColumns, the display order, backwards from the column. It returns null for row
  /// types other than Visible, for the first column, and for a column that is not in the list,
  /// where IndexOf gives -1 and the loop never runs.
  /// </summary>
  private TableColumn GetPreviousVisibleColumn(TableColumn column, TableRowType rowType)
  {
    TableColumn previousColumn = null;
    if (rowType == TableRowType.Visible)
    {
      for (int index = this.sortedColumns.IndexOf(column) - 1; index >= 0; --index)
      {
        if (this.sortedColumns[index].visible && !this.sortedColumns[index].Hidden)
          return this.sortedColumns[index];
      }
    }
    return previousColumn;
  }

  /// <summary>
  /// Index 0 or disabled sticking clears the sticky row. An out-of-range index throws inside the
  /// try and leaves the previous sticky row in place.
  /// </summary>
  private void SetStickyRow(int rowIndex)
  {
    try
    {
      if (this.UseSticking && rowIndex > 0)
      {
        this.stickyRow = this.rows[rowIndex];
        this.stickyRowIndex = rowIndex;
      }
      else
      {
        this.stickyRow = null;
        this.stickyRowIndex = 0;
      }
    }
    catch
    {
    }
  }

  /// <summary>
  /// The delta is scaled by scrollRowFactor and truncated, then the new offset is clamped to [0,
  /// maxVerticalPixelOffset]. For example, offset 10 with delta -30 and factor 1 gives 0. A redraw
  /// is requested only when the offset actually changes.
  /// </summary>
  private void ScrollVertically(int delta)
  {
    delta = (int) (delta / this.scrollRowFactor);
    int y = this.verticalPixelOffset;
    if (this.verticalPixelOffset + delta < 0)
      y = 0;
    else if (this.verticalPixelOffset + delta > this.maxVerticalPixelOffset)
      y = this.maxVerticalPixelOffset;
    else
      y += delta;
    if (y == this.verticalPixelOffset)
      return;
    this.verticalPixelOffset = y;
    this.bg.IsDirty = true;
  }

  public int RowsLimit
  {
    get
    {
      return this.rowsLimit;
    }
    // Zero or a negative value means no limit. Otherwise rows are trimmed from the bottom until
    // the filtered-visible count equals the limit, and each removed row is also removed from the
    // id dictionary and disposed.
    set
    {
      this.rowsLimit = value;
      int rowsCount = this.GetRowsCount(TableRowType.VisibleByFilter);
      if (this.rowsLimit <= 0 || rowsCount <= this.rowsLimit)
        return;
      lock (this.rowsLocker)
      {
        while (rowsCount > this.rowsLimit)
        {
          TableRow lastVisibleRow = this.LastVisibleRow;
          this.rowsLocker.Remove(lastVisibleRow.item.ItemId);
          this.rows.Remove(lastVisibleRow);
          lastVisibleRow.Dispose();
          --rowsCount;
        }
      }
    }
  }

  private TableRow FirstVisibleRow
  {
    get
    {
      for (int index = 0; index < this.rows.Count; ++index)
      {
        if (this.rows[index].Visible)
          return this.rows[index];
      }
      return null;
    }
  }

  private TableRow LastVisibleRow
  {
    get
    {
      for (int index = this.rows.Count - 1; index >= 0; --index)
      {
        if (this.rows[index].Visible)
          return this.rows[index];
      }
      return null;
    }
  }

  private void ApplyColumns(TableRow row, List<TableColumn> tableColumns)
  {
  }

  /// <summary>
  /// rowsLocker serves both as the lock object and as the id-to-row dictionary. All work, including
  /// the rowRemoved callback, runs inside the lock. The method returns the removed, already
  /// disposed row, or null for an unknown id.
  /// </summary>
  public TableRow RemoveItem(string id)
  {
    TableRow tableRow1 = null;
    lock (this.rowsLocker)
    {
      if (this.rowsLocker.TryGetValue(id, out tableRow1))
      {
        this.rowsLocker.Remove(id);
        this.rows.Remove(tableRow1);
        if (this.fGroupIndex != -1)
        {
          // The group is found by the same key AddItem used: the grouping cell's formatted text,
          // or a fallback key when that text is null. A group header is removed and disposed once
          // its last child is gone.
          string key = tableRow1.cells[this.fGroupIndex].FormattedValue ?? g.qf.냐();
          TableGroupRow tableGroupRow;
          if (this.groupRows.TryGetValue(key, out tableGroupRow))
          {
            tableGroupRow.ChildRows.Remove(tableRow1);
            if (tableGroupRow.ChildRows.Count == 0)
            {
              this.rows.Remove(tableGroupRow);
              tableGroupRow.Dispose();
              this.groupRows.Remove(key);
            }
          }
        }
        // While drawing is suspended, selection, the scrollbar check and the repaint are all
        // skipped.
        if (!this.suspendDrawing)
        {
          if (this.selectedItemIds.Contains(id))
          {
            this.selectedItemIds.Remove(id);
            this.RaiseSelectionChanged();
          }
          this.tableAction = new Action<Table>(this.CheckCurrentScrollBar);
          this.bg.IsDirty = true;
          this.NeedUpdateInfo = true;
        }
        tableRow1.Dispose();
        this.ClearAlertsCache(id);
        Action action = this.rowRemoved;
        if (action != null)
          action();
      }
    }
    return tableRow1;
  }

  /// <summary>
  /// Only coloring alerts keep per-item caches, so only those are cast and cleared.
  /// </summary>
  private void ClearAlertsCache(string itemId)
  {
    try
    {
      for (int index = 0; index < this.alerts.Count; ++index)
      {
        if (this.alerts[index].IsColoringAlert)
          ((TableAlert) this.alerts[index]).ClearCache(itemId);
      }
    }
    catch
    {
    }
  }

  /// <summary>
  /// The subscription is lock-free. It builds the combined delegate and publishes it with
  /// CompareExchange, retrying if another thread changed rowRemoved between the read and the swap.
  /// </summary>
  public event Action OnRowRemoved
  {
    add
    {
      Action action1 = this.rowRemoved;
      Action action2;
      do
      {
        action2 = action1;
        Action newValue = (Action) Delegate.Combine(action2, value);
        action1 = Interlocked.CompareExchange<Action>(ref this.rowRemoved, newValue, action2);
      }
      while (action1 != action2);
    }
    remove
    {
      Action action1 = this.rowRemoved;
      Action action2;
      do
      {
        action2 = action1;
        Action newValue = (Action) Delegate.Remove(action2, value);
        action1 = Interlocked.CompareExchange<Action>(ref this.rowRemoved, newValue, action2);
      }
      while (action1 != action2);
    }
  }

  /// <summary>
  /// Gets or sets a value indicating whether the RowsLimit property sets a limit only for filtered rows or for all.
  /// </summary>
  public bool UseVisibleRowsForRowsLimit
  {
    get
    {
      return this.useVisibleRowsForRowsLimit;
    }
    set
    {
      this.useVisibleRowsForRowsLimit = value;
    }
  }

  /// <summary>
  /// A duplicate id returns the existing row and disposes the new item. count is incremented for
  /// duplicates too.
  /// </summary>
  public TableRow AddItem(TableItem item)
  {
    if (item == null)
      return null;
    ++this.count;
    TableRow row;
    if (this.rowsLocker.TryGetValue(item.ItemId, out row))
    {
      if (!this.suspendDrawing)
      {
        this.NeedUpdateInfo = true;
        this.bg.IsDirty = true;
      }
      item.Dispose();
      return row;
    }
    lock (this.rowsLocker)
    {
      row = new TableRow(item, this);
      try
      {
        this.ApplyColumns(row, this._columns);
      }
      catch
      {
      }
      row.FillRowByItem(item);
      // Limits apply only without grouping. In Stream mode, a new row that starts invisible is
      // dropped and null is returned.
      if (this.fGroupIndex == -1 && this.rowsLimit > 0)
      {
        if (!row.Visible && this.RowAddingBehavior == TableRowAddingBehavior.Stream)
          return null;
        int num = this.UseVisibleRowsForRowsLimit ? this.GetRowsCount(TableRowType.VisibleByFilter) : this.rows.Count;
        // One row is evicted per add. With AddToEnd it is the oldest at the top, otherwise the one
        // at the bottom. For example, limit 100, 100 rows and AddToEnd: the first visible row goes
        // and the new row is appended.
        if (this.rowsLimit > 0 && num >= this.rowsLimit)
        {
          TableRow firstVisibleRow = this.AddToEnd ? this.FirstVisibleRow : this.LastVisibleRow;
          this.rowsLocker.Remove(firstVisibleRow.item.ItemId);
          this.rows.Remove(firstVisibleRow);
          this.ClearAlertsCache(firstVisibleRow.item.ItemId);
          firstVisibleRow.Dispose();
        }
      }
      this.rowsLocker[item.ItemId] = row;
      if (this.fGroupIndex == -1)
      {
        if (this.AddToEnd)
          this.rows.Add(row);
        else
          this.rows.Insert(0, row);
      }
      // In a new group, the header is inserted sorted from the top and its first child goes right
      // after it. Either way, a child is shown only if its group is expanded.
      if (this.fGroupIndex != -1)
      {
        string key = row.cells[this.fGroupIndex].FormattedValue ?? g.qf.냐();
        TableGroupRow tableGroupRow;
        if (this.groupRows.TryGetValue(key, out tableGroupRow))
        {
          this.InsertSorted(row, this.rows.IndexOf(tableGroupRow) + 1);
          tableGroupRow.ChildRows.Add(row);
          row.VisibleByGrouping = tableGroupRow.Expanded;
        }
        else
        {
          tableGroupRow = new TableGroupRow(this);
          tableGroupRow.GroupValue = key;
          this.groupRows[key] = tableGroupRow;
          if (this.DefaultExpandGroupRow)
            tableGroupRow.Expand();
          int groupIndex = this.InsertSorted(tableGroupRow, 0);
          this.rows.Insert(groupIndex + 1, row);
          tableGroupRow.ChildRows.Add(row);
          row.VisibleByGrouping = tableGroupRow.Expanded;
        }
      }
    }
    // The search starts at the old sticky index because insertions before it only move the row
    // forward. If the row is not found, sticking is cleared. Otherwise, when CorrectScrollPosition
    // adjusts the index, the scroll position follows the sticky row.
    if (this.UseSticking && this.stickyRow != null)
    {
      int stickyIndex = this.rows.IndexOf(this.stickyRow, this.stickyRowIndex);
      if (stickyIndex == -1)
      {
        this.stickyRow = null;
        this.stickyRowIndex = 0;
      }
      else if (this.CorrectScrollPosition(ref stickyIndex))
      {
        this.stickyRowIndex = stickyIndex;
        this.scrollPosition = stickyIndex;
      }
    }
    if (!this.suspendDrawing)
    {
      this.NeedUpdateInfo = true;
      this.bg.IsDirty = true;
    }
    // Resorting is deferred by a flag rather than done on every add.
    if (this.AutoSort && this.SortIndex != -1)
      this.needResort = true;
    return row;
  }

  /// <summary>
  /// This lookup reads the dictionary without taking rowsLocker.
  /// </summary>
  public TableRow FindRow(string itemId)
  {
    TableRow tableRow;
    this.rowsLocker.TryGetValue(itemId, out tableRow);
    return tableRow;
  }

  /// <summary>
  /// Linear scan from startIndex (values of 0 or below start at 0). The row goes before the first
  /// existing row that TableRowComparer ranks after it, and the comparison continues across all
  /// later rows, not just one group. If no row ranks after it, the row is inserted at startIndex.
  /// The method returns the insertion index.
  /// </summary>
  private int InsertSorted(TableRow row, int startIndex)
  {
    if (this.rows.Count == 0)
    {
      this.rows.Insert(0, row);
      return 0;
    }
    TableRowComparer comparer = new TableRowComparer(this);
    int index1 = 0;
    if (startIndex > 0)
      index1 = startIndex;
    for (int index2 = index1; index2 < this.rows.Count; ++index2)
    {
      if (comparer.Compare(row, this.rows[index2]) < 0)
      {
        this.rows.Insert(index2, row);
        return index2;
      }
    }
    this.rows.Insert(startIndex, row);
    return startIndex;
  }
}
