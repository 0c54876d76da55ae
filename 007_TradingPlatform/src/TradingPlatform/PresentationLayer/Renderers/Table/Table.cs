/*
 * Handles mouse input, column widths and order, total-row values, tooltips, cursors and disposal
 * for a table drawn by a background renderer. OnMouseDown records the hit-test result, the active
 * column and row, and a drag mode in movingType. OnMouseMove acts on that mode: scrolling,
 * resizing, column or row dragging, or handing a row to drag-and-drop. It also picks the cursor
 * and tooltip. OnMouseUp completes the gesture, and its finally block always resets the drag
 * state. Row clicks from down and up share ProcessRowClick, which edits selectedItemIds, and most
 * changes only set bg.IsDirty so the next render pass repaints.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Native;
using TradingPlatform.PresentationLayer.Plugins;

namespace TradingPlatform.PresentationLayer.Renderers.Table;

public partial class Table : BackgroundRenderer, IDisposable, ICustomizable, IColumnDefinitionProvider
{
	/// <summary>
	/// Computes one column's total from aggregates the caller has already gathered (row count,
	/// plain sum and absolute sum), optionally for a group row. Sum, AbsoluteSum and Average give a
	/// real value only for numeric-sorted columns; otherwise value is 0 and text is just the
	/// column's totalText. An unrecognised totalType leaves value 0 and text empty.
	/// </summary>
	private void CalculateTotal(TableColumn column, out double value, out string text, int count, double sum, double absoluteSum, TableGroupRow groupRow)
	{
		value = 0.0;
		text = string.Empty;
		string formatted = g.qf.냐();
		if (column.totalType == AdvancedDataGridViewTextBoxColumnTotalType.Sum)
		{
			if (column.SortRule != AdvancedDataGridViewTextBoxColumnSortRule.Numeric)
			{
				value = 0.0;
				text = column.totalText;
			}
			else
			{
				// The double-to-decimal conversion throws OverflowException for NaN, infinity or
				// sums outside decimal's range.
				value = (double)(decimal)sum;
				// Only the Sum branch consults the optional formatter, and a null result falls
				// back to the built-in formatting by column type.
				string custom = totalTextFormatter?.Invoke(value, column.Index, groupRow);
				if (custom != null)
				{
					formatted = custom;
				}
				else
				{
					formatted = ((ColumnDefinitions[column.Index].ColumnType != TableComparingType.Int) ? value.ToString(g.qf.낭낥()) : value.ToString(g.qf.냶()));
				}
				// When totalText is set, it is prefixed with a separator, otherwise the formatted
				// number stands alone.
				text = ((!string.IsNullOrEmpty(column.totalText)) ? (column.totalText + g.qf.냝() + formatted) : formatted);
			}
		}
		else if (column.totalType == AdvancedDataGridViewTextBoxColumnTotalType.AbsoluteSum)
		{
			if (column.SortRule != AdvancedDataGridViewTextBoxColumnSortRule.Numeric)
			{
				value = 0.0;
				text = column.totalText;
				return;
			}
			value = absoluteSum;
			formatted = ((ColumnDefinitions[column.Index].ColumnType != TableComparingType.Int) ? value.ToString(g.qf.낭낥()) : value.ToString(g.qf.냶()));
			text = ((!string.IsNullOrEmpty(column.totalText)) ? (column.totalText + g.qf.냝() + formatted) : formatted);
		}
		else if (column.totalType == AdvancedDataGridViewTextBoxColumnTotalType.Number)
		{
			// Number counts rows and, unlike the other types, applies to non-numeric columns as
			// well.
			value = count;
			text = ((!string.IsNullOrEmpty(column.totalText)) ? (column.totalText + g.qf.냝() + value) : value.ToString());
		}
		else if (column.totalType == AdvancedDataGridViewTextBoxColumnTotalType.Average)
		{
			if (column.SortRule != AdvancedDataGridViewTextBoxColumnSortRule.Numeric)
			{
				value = 0.0;
				text = column.totalText;
				return;
			}
			// A zero or negative count yields 0 instead of dividing. For example, sum 10 over
			// count 4 gives 2.5.
			value = ((count <= 0) ? 0.0 : (sum / count));
			// The format depends on the value, not the column type. An average of 8/4 = 2 has no
			// fractional part and uses the same format the Sum branch uses for Int columns, while
			// 2.5 uses the other format.
			formatted = ((value - (int)value == 0.0) ? value.ToString(g.qf.냶()) : value.ToString(g.qf.낭낥()));
			text = ((!string.IsNullOrEmpty(column.totalText)) ? (column.totalText + g.qf.냝() + formatted) : formatted);
		}
	}

	public override void Dispose()
	{
		// Disposes every alert action before the table's own state is cleared.
		for (int i = 0; i < alerts.alerts.Count; i++)
		{
			for (int j = 0; j < alerts.alerts[i].actions.Count; j++)
			{
				alerts.alerts[i].actions[j].Dispose();
			}
		}
		// Set before ClearAll, so anything consulting isDisposed during clearing already sees the
		// table as disposed.
		isDisposed = true;
		ClearAll();
		for (int k = 0; k < tableColumns.Count; k++)
		{
			tableColumns[k].Dispose();
		}
		tableColumns.Clear();
		RightClickHandler = null;
		// The base dispose runs last, after columns and handlers are released.
		base.Dispose();
	}

	/// <summary>
	/// Keeps the total width roughly constant in autosize mode: the width change of the active
	/// column is spread evenly, with the opposite sign, over the visible, non-hidden columns after
	/// it in display order. For example, widening by 30 with three such columns narrows each by 10.
	/// The 7.0 floor means the total is not preserved once a column hits it. Any exception,
	/// including one from an active index of -1, is logged and swallowed.
	/// </summary>
	protected virtual void CorrectColumnsWidth(double change)
	{
		try
		{
			if (Autosize)
			{
				int columnsToCorrect = 0;
				int activeSortedIndex = sortedColumns.IndexOf(columns[ActiveColumnIndex]);
				for (int i = activeSortedIndex + 1; i < sortedColumns.Count; i++)
				{
					if (sortedColumns[i].visible && !sortedColumns[i].Hidden)
					{
						columnsToCorrect++;
					}
				}
				if (columnsToCorrect > 0)
				{
					double changePerColumn = change / columnsToCorrect;
					for (int j = activeSortedIndex + 1; j < sortedColumns.Count; j++)
					{
						if (sortedColumns[j].visible && !sortedColumns[j].Hidden)
						{
							sortedColumns[j].Width -= changePerColumn;
							if (sortedColumns[j].Width < 7.0)
							{
								sortedColumns[j].Width = 7.0;
							}
						}
					}
				}
			}
		}
		catch (Exception exception)
		{
			global::TradingPlatform.BusinessLayer.Core.Instance.Loggers.Log(exception, null, (global::TradingPlatform.BusinessLayer.LoggingLevel)2, null);
		}
	}

	public virtual NativeCursors Cursor
	{
		get
		{
			return NativeControl.CursorNative;
		}
		set
		{
			NativeControl.CursorNative = value;
		}
	}

	protected virtual NativeCursors DefaultCursor => defaultCursor;

	/// <summary>
	/// Only pushes the text to the native control when it differs from the last value sent, so
	/// repeated calls with the same text cost nothing.
	/// </summary>
	public void SetToolTip(string newToolTip)
	{
		if (newToolTip != currentToolTip)
		{
			NativeControl.ToolTip = newToolTip;
			currentToolTip = newToolTip;
		}
	}

	/// <summary>
	/// Lock-free add and remove: each builds a new delegate from the current one and publishes it
	/// with CompareExchange. If another thread changed the field in between, the loop retries with
	/// the fresh value.
	/// </summary>
	public event Table.ProcessCursorHandler ProcessCursor
	{
		add
		{
			Table.ProcessCursorHandler current = processCursorHandler;
			Table.ProcessCursorHandler previous;
			do
			{
				previous = current;
				Table.ProcessCursorHandler combined = (Table.ProcessCursorHandler)Delegate.Combine(previous, value);
				current = global::System.Threading.Interlocked.CompareExchange(ref processCursorHandler, combined, previous);
			}
			while (current != previous);
		}
		remove
		{
			Table.ProcessCursorHandler current = processCursorHandler;
			Table.ProcessCursorHandler previous;
			do
			{
				previous = current;
				Table.ProcessCursorHandler reduced = (Table.ProcessCursorHandler)Delegate.Remove(previous, value);
				current = global::System.Threading.Interlocked.CompareExchange(ref processCursorHandler, reduced, previous);
			}
			while (current != previous);
		}
	}

	/// <summary>
	/// Refreshes every data row from its item (group rows are skipped), optionally refilling the
	/// cells and running a caller action per row. An exception stops the loop and is swallowed, so
	/// later rows are skipped and the dirty flag is not set.
	/// </summary>
	public void UpdateAllItems(bool fullUpdate = false, Action<TableRow> customRowAction = null)
	{
		try
		{
			for (int i = 0; i < tableRows.Count; i++)
			{
				TableRow tableRow = tableRows[i];
				if (!(tableRow is TableGroupRow))
				{
					tableRow.updateItem(tableRow.item);
					if (fullUpdate)
					{
						tableRow.FillRowByItem(tableRow.item);
					}
					customRowAction?.Invoke(tableRow);
				}
			}
			bg.IsDirty = true;
		}
		catch
		{
		}
	}

	public event Table.ClickCheckBoxInHeaderHandler ClickCheckBoxInHeader
	{
		add
		{
			Table.ClickCheckBoxInHeaderHandler current = clickCheckBoxInHeaderHandler;
			Table.ClickCheckBoxInHeaderHandler previous;
			do
			{
				previous = current;
				Table.ClickCheckBoxInHeaderHandler combined = (Table.ClickCheckBoxInHeaderHandler)Delegate.Combine(previous, value);
				current = global::System.Threading.Interlocked.CompareExchange(ref clickCheckBoxInHeaderHandler, combined, previous);
			}
			while (current != previous);
		}
		remove
		{
			Table.ClickCheckBoxInHeaderHandler current = clickCheckBoxInHeaderHandler;
			Table.ClickCheckBoxInHeaderHandler previous;
			do
			{
				previous = current;
				Table.ClickCheckBoxInHeaderHandler reduced = (Table.ClickCheckBoxInHeaderHandler)Delegate.Remove(previous, value);
				current = global::System.Threading.Interlocked.CompareExchange(ref clickCheckBoxInHeaderHandler, reduced, previous);
			}
			while (current != previous);
		}
	}

	private void OnClickCheckBoxInHeader(int columnIndex)
	{
		clickCheckBoxInHeaderHandler?.Invoke(this, columnIndex);
	}

	protected void OnMouseMove(NativeMouseEventArgs e)
	{
		// Column dragging starts only once the held button has moved more than 5 pixels on either
		// axis from a press inside the header, and only when no other drag mode is active.
		if ((int)e.Button == 1048576 && AllowColumnsReordering && !mouseDownLocation.IsEmpty && !columnMovingStarted && (global::System.Math.Abs(mouseDownLocation.X - e.Location.X) > 5 || global::System.Math.Abs(mouseDownLocation.Y - e.Location.Y) > 5) && !ReadOnly && HitTest(mouseDownLocation).Zone == TableZone.Header && movingType == TableMovingType.None)
		{
			columnMovingStarted = true;
			movingType = TableMovingType.ColumnMoving;
			ActiveColumnIndex = HitTest(mouseDownLocation).ColumnIndex;
			if (ActiveColumnIndex != -1)
			{
				// Remembers how far the press point is from the header's left edge, so the dragged
				// header can keep that grip while drawn.
				dragOffset = tableColumns[ActiveColumnIndex].HeaderDisplayRect.Left - mouseDownLocation.X;
			}
		}
		string text = null;
		global::System.Drawing.Point lastMousePos = lastMousePosition;
		lastMousePosition = e.Location;
		lastMoveTestInfo = HitTest(e.Location);
		// The scrollbar is shown fully opaque while hovered and fades back to 128 when the pointer
		// leaves, except during a thumb drag.
		if (verticalScrollHoverRect.Contains(e.Location))
		{
			scrollAnimator.AnimateScrollShow(byte.MaxValue);
		}
		else if (scrollAnimator.CurrentScrollTransparency > 128 && !isVerticalScrollDragging)
		{
			scrollAnimator.AnimateScrollHide(128);
		}
		if (movingType == TableMovingType.VerticalScroll)
		{
			// Maps Y to a scroll position and adds the dragOffset taken at mouse-down, so the
			// thumb stays under the point where it was grabbed. The position is applied only if
			// CorrectScrollPosition accepts it.
			int position = (int)(scrollRange * e.Y / (scrollHeight - scrollThumbHeight) + dragOffset);
			if (CorrectScrollPosition(ref position))
			{
				if (UseSticking)
				{
					StickScrollPosition(position);
				}
				scrollPosition = position;
				bg.IsDirty = true;
			}
		}
		else if (movingType == TableMovingType.HorizontalScroll)
		{
			// Horizontal dragging passes only the X delta since the previous move event.
			MoveHorizontalScroll(lastMousePosition.X - lastMousePos.X);
		}
		else if (!ReadOnly && movingType == TableMovingType.ColumnResize && ActiveColumnIndex != -1)
		{
			// The pixel delta is divided by scaleFactor so widths are kept in unscaled units. The
			// 7.0 floor matches the one used in CorrectColumnsWidth.
			double widthChange = (int)global::System.Math.Round((double)(e.X - lastMousePos.X)) / scaleFactor;
			double newWidth = widthChange + tableColumns[ActiveColumnIndex].Width;
			if (newWidth < 7.0)
			{
				newWidth = 7.0;
			}
			if (columns[ActiveColumnIndex].Width != newWidth)
			{
				ApplyNewColumnWidth(ActiveColumnIndex, newWidth, widthChange);
			}
		}
		else if (!ReadOnly && movingType == TableMovingType.ColumnMoving && ActiveColumnIndex != -1)
		{
			bg.IsDirty = true;
		}
		else if (!ReadOnly && movingType == TableMovingType.RowMoving && (e.X < 0 || e.Y < 0 || e.X >= controlWidth || e.Y >= controlHeight))
		{
			movingType = TableMovingType.None;
			TableRow tableRow = GetMouseDownRow();
			if (tableRow != null && !(tableRow is TableGroupRow))
			{
				CallOnDoDragDrop(tableRow.item);
			}
		}
		else if (!ReadOnly && (int)e.Button == 1048576)
		{
			try
			{
				TableRow tableRow2 = GetMouseDownRow();
				// With the button held, a drag begins once the pointer reaches a different zone,
				// column or row than the press. It reorders rows in place only when reordering is
				// allowed and AutoSort is off; otherwise it starts drag-and-drop.
				if (tableRow2 != null && !(tableRow2 is TableGroupRow) && (lastMoveTestInfo.Zone != LastMouseDownInfo.Zone || lastMoveTestInfo.ColumnIndex != LastMouseDownInfo.ColumnIndex || lastMoveTestInfo.RowIndex != LastMouseDownInfo.RowIndex))
				{
					if (AllowRowsReordering && !AutoSort)
					{
						movingType = TableMovingType.RowMoving;
					}
					else
					{
						CallOnDoDragDrop(tableRow2.item);
					}
				}
			}
			catch
			{
			}
		}
		TableCell tableCell = null;
		TableHitTestInfo tableHitTestInfo = HitTest(e.Location);
		// Cursor priority: scroll thumb, then resize splitter, header tooltip, group-row hand,
		// then cell tooltips. The first matching zone wins.
		NativeCursors nativeCursors = DefaultCursor;
		if (tableHitTestInfo.Zone == TableZone.VerticalScrollActiveZone)
		{
			nativeCursors = NativeCursors.Default;
		}
		else if ((tableHitTestInfo.Zone == TableZone.HeaderGrid || movingType == TableMovingType.ColumnResize || (resizeColumnType == TableResizeColumnType.Grid && tableHitTestInfo.Zone == TableZone.Grid)) && (tableHitTestInfo.ColumnIndex != lastColumnIndex || !Autosize) && AllowColumnsResizing && tableHitTestInfo.ColumnIndex != -1)
		{
			if (IsResizingColumnAllowed(tableHitTestInfo.ColumnIndex))
			{
				nativeCursors = NativeCursors.VSplit;
			}
		}
		else if (tableHitTestInfo.Zone == TableZone.Header && tableHitTestInfo.ColumnIndex != -1)
		{
			text = tableColumns[tableHitTestInfo.ColumnIndex].ToolTipHeaderText;
		}
		else if (tableHitTestInfo.GroupedRow && AllowCollapseGroupRows)
		{
			nativeCursors = NativeCursors.Hand;
		}
		else if (tableHitTestInfo.Zone == TableZone.Table && tableHitTestInfo.RowIndex != -1 && tableHitTestInfo.ColumnIndex != -1)
		{
			TableCell tableCell2 = tableRows[tableHitTestInfo.RowIndex].cells[tableHitTestInfo.ColumnIndex];
			TableColumn tableColumn = ((columns.Count > tableHitTestInfo.ColumnIndex && tableHitTestInfo.ColumnIndex != -1) ? tableColumns[tableHitTestInfo.ColumnIndex] : null);
			string columnToolTip = ((tableColumn != null) ? tableColumn.ToolTipCellText : null);
			// Tooltip source for a cell: its full text when it does not fit, then the cell's own
			// tooltip, then the column's, then the column renderer's. Each switch to a new cell
			// first clears the tooltip, because SetToolTip ignores unchanged text; without that,
			// two adjacent cells with the same text would not re-show it.
			if (ShowTooltipForCell && !tableCell2.ValueFittedInRectangle)
			{
				text = tableCell2.FormattedValue;
				if (toolTipCell != tableCell2)
				{
					SetToolTip(string.Empty);
				}
				tableCell = tableCell2;
			}
			else if (!string.IsNullOrEmpty(tableCell2.ToolTip) || !string.IsNullOrEmpty(columnToolTip))
			{
				text = ((!string.IsNullOrEmpty(tableCell2.ToolTip)) ? tableCell2.ToolTip : columnToolTip);
				if (toolTipCell != tableCell2)
				{
					SetToolTip(string.Empty);
				}
				tableCell = tableCell2;
			}
			else if (tableColumn.QuickTableColumnRenderer != null)
			{
				text = tableColumn.QuickTableColumnRenderer.GetToolTip(tableRows[tableHitTestInfo.RowIndex]);
				if (toolTipCell != tableCell2)
				{
					SetToolTip(string.Empty);
				}
				tableCell = tableCell2;
			}
		}
		// Null unless the pointer is over a cell that produced a tooltip.
		toolTipCell = tableCell;
		if (processCursorHandler != null)
		{
			// A subscriber may replace the chosen cursor, and it receives the hit-test result for
			// the current point.
			nativeCursors = processCursorHandler(this, e.Location, nativeCursors, tableHitTestInfo);
		}
		// With AllowCustomCursor set, the table never assigns the cursor itself.
		if (Cursor != nativeCursors && !AllowCustomCursor)
		{
			Cursor = nativeCursors;
		}
		// Repaints when the pointer crosses the highlight rectangle's edge, or when it moves to a
		// different cell or zone. In Hover selection mode it also repaints on a row change.
		if (highlightRect.Contains(lastMousePos) != highlightRect.Contains(lastMousePosition))
		{
			bg.IsDirty = true;
		}
		else
		{
			TableColumn tableColumn2 = ((columns.Count > tableHitTestInfo.ColumnIndex && tableHitTestInfo.ColumnIndex != -1) ? tableColumns[tableHitTestInfo.ColumnIndex] : null);
			TableHitTestInfo tableHitTestInfo2 = HitTest(lastMousePos);
			if (lastMoveTestInfo != null && (tableHitTestInfo2.Zone != lastMoveTestInfo.Zone || tableHitTestInfo2.ColumnIndex != lastMoveTestInfo.ColumnIndex || tableHitTestInfo2.RowIndex != lastMoveTestInfo.RowIndex))
			{
				bg.IsDirty = true;
			}
			else if (lastMoveTestInfo != null && selectionType == TableSelectionType.Hover && tableHitTestInfo2.RowIndex != lastMoveTestInfo.RowIndex)
			{
				bg.IsDirty = true;
			}
			if (tableColumn2 != null)
			{
				// Tracks hover over the sort glyph so a repaint happens only when the hover state
				// flips.
				if (!isSortingRectHovered && tableColumn2.SortingRect.Contains(lastMousePosition))
				{
					isSortingRectHovered = true;
					bg.IsDirty = true;
				}
				else if (isSortingRectHovered && !tableColumn2.SortingRect.Contains(lastMousePosition))
				{
					isSortingRectHovered = false;
					bg.IsDirty = true;
				}
			}
		}
		SetToolTip(text);
	}

	private TableRow GetMouseDownRow()
	{
		// The row is returned only if the press hit a real cell in the table zone, and its index
		// is still within tableRows, which may have changed since the press.
		if (LastMouseDownInfo != null && LastMouseDownInfo.Zone == TableZone.Table && LastMouseDownInfo.RowIndex != -1 && LastMouseDownInfo.ColumnIndex != -1 && LastMouseDownInfo.RowIndex < tableRows.Count)
		{
			return tableRows[LastMouseDownInfo.RowIndex];
		}
		return null;
	}

	/// <summary>
	/// Takes an object so it can be called with a boxed index; anything other than an int is
	/// ignored. It copies the header checkbox state onto every row item, then notifies subscribers
	/// and fully refreshes all rows.
	/// </summary>
	private void ApplyHeaderCheckState(object columnIndexObject)
	{
		if (!(columnIndexObject is int))
		{
			return;
		}
		int columnIndex = (int)columnIndexObject;
		CheckState checkBoxInHeaderState = columns[columnIndex].CheckBoxInHeaderState;
		for (int i = 0; i < tableRows.Count; i++)
		{
			if (tableRows[i].item != null)
			{
				tableRows[i].item.CheckedState = checkBoxInHeaderState;
			}
		}
		bg.IsDirty = true;
		OnClickCheckBoxInHeader(columnIndex);
		UpdateAllItems(fullUpdate: true);
	}

	/// <summary>
	/// Moves column1 just before or after column2 in display order, then renumbers display indices
	/// 0..n-1. For example, with order A B C D, moving A after C removes A (B C D), inserts it at
	/// C's index + 1 = 2, and gives B C A D.
	/// </summary>
	protected virtual void SwitchDisplayIndex(TableColumn column1, TableColumn column2, bool prev)
	{
		if (column1 == null || column2 == null || column1 == column2)
		{
			return;
		}
		List<TableColumn> list = new List<TableColumn>();
		list.AddRange(sortedColumns.ToArray());
		list.Remove(column1);
		list.Insert(list.IndexOf(column2) + ((!prev) ? 1 : 0), column1);
		for (int i = 0; i < list.Count; i++)
		{
			list[i].DisplayIndex = i;
		}
		UpdateSortedColumns();
		bg.IsDirty = true;
		// Subscribers receive column1's index, because column1 is the column that moved.
		ColumnDisplayIndexChanged?.Invoke(this, column1.index);
	}

	/// <summary>
	/// Sets the new width first, so CorrectColumnsWidth compensates the following columns before
	/// subscribers are told.
	/// </summary>
	protected virtual void ApplyNewColumnWidth(int ActiveColumnIndex, double newW, double change)
	{
		tableColumns[ActiveColumnIndex].Width = newW;
		CorrectColumnsWidth(change);
		ColumnWidthChanged?.Invoke(this, ActiveColumnIndex);
		bg.IsDirty = true;
	}

	protected void OnMouseUp(NativeMouseEventArgs e)
	{
		try
		{
			// This button value is handled here rather than on mouse-down: a header or filter
			// click opens the header menu at the screen point, and a table click opens the main
			// menu.
			if (!ReadOnly && (int)e.Button == 2097152)
			{
				TableHitTestInfo tableHitTestInfo = HitTest(e.Location);
				global::System.Drawing.Point point = NativeControl.PointToScreen(e.X, e.Y);
				if (tableHitTestInfo.Zone == TableZone.Header || tableHitTestInfo.Zone == TableZone.HeaderFilter)
				{
					if (AllowHeaderContextMenu)
					{
						HeaderContextMenu.Position = new global::System.Drawing.Point(point.X, point.Y);
						CallHeaderContextMenuReady(HeaderContextMenu);
					}
				}
				else if (tableHitTestInfo.Zone == TableZone.Table && MainContextMenu != null)
				{
					// Right-clicking a row that is already selected passes keepSelection, so the
					// menu acts on the existing multi-row selection instead of resetting it.
					bool clickedSelectedRow = tableHitTestInfo.Zone == TableZone.Table && tableHitTestInfo.RowIndex != -1 && !tableHitTestInfo.GroupedRow && selectedItemIds.Contains(tableRows[tableHitTestInfo.RowIndex].item.ItemId);
					ProcessRowClick(tableHitTestInfo, e, clickedSelectedRow);
					RaiseSelectionChanged();
					ShowMainRendererMenu(new global::System.Drawing.Point(point.X, point.Y));
				}
			}
			// A header click that never became a drag toggles the header checkbox when the release
			// lands on it; otherwise it changes sorting.
			if ((int)e.Button == 1048576 && !columnMovingStarted && !ReadOnly && HitTest(mouseDownLocation).Zone == TableZone.Header && movingType == TableMovingType.None && ActiveColumnIndex != -1)
			{
				if (columns.Count > 0 && ActiveColumnIndex != -1 && tableColumns[ActiveColumnIndex].ShowCheckBoxInHeader && tableColumns[ActiveColumnIndex].CheckBoxInHeaderRect.Contains(e.Location))
				{
					tableColumns[ActiveColumnIndex].CheckBoxInHeaderState = ((tableColumns[ActiveColumnIndex].CheckBoxInHeaderState != CheckState.Checked) ? CheckState.Checked : CheckState.Unchecked);
					ApplyHeaderCheckState(ActiveColumnIndex);
				}
				else if (AllowSorting && !LockSorting && (ActiveColumnIndex == -1 || columns[ActiveColumnIndex].UseSorting))
				{
					// Clicking the grouped column flips the group order, clicking the current sort
					// column flips the direction, and any other column becomes the sort column.
					// The resort itself is queued on actionProcessor, not run inline.
					if (ActiveColumnIndex == fGroupIndex)
					{
						GroupAsc = !GroupAsc;
					}
					else if (SortIndex == ActiveColumnIndex)
					{
						Asc = !Asc;
					}
					else
					{
						SortIndex = ActiveColumnIndex;
					}
					actionProcessor.Push(delegate
					{
						Resort();
					});
				}
			}
			else if (movingType == TableMovingType.ColumnMoving && ActiveColumnIndex != -1 && lastMoveTestInfo != null && lastMoveTestInfo.ColumnIndex != -1)
			{
				if (lastMoveTestInfo.ColumnIndex != ActiveColumnIndex && IsSwitchingColumnsValid(lastMoveTestInfo.ColumnIndex, ActiveColumnIndex))
				{
					bool prev = false;
					// For an adjacent target, the side follows the direction of the move.
					// Otherwise the release point decides: for a header at left 100 with width 80,
					// a release at X=130 is 30 from the edge, which is less than 40, so the column
					// is inserted before the target.
					if (columns[lastMoveTestInfo.ColumnIndex].DisplayIndex - tableColumns[ActiveColumnIndex].DisplayIndex != 1)
					{
						if (columns[lastMoveTestInfo.ColumnIndex].DisplayIndex - tableColumns[ActiveColumnIndex].DisplayIndex == -1)
						{
							prev = true;
						}
						else if (e.X - tableColumns[lastMoveTestInfo.ColumnIndex].HeaderDisplayRect.Left < tableColumns[lastMoveTestInfo.ColumnIndex].HeaderDisplayRect.Width / 2)
						{
							prev = true;
						}
					}
					SwitchDisplayIndex(columns[ActiveColumnIndex], tableColumns[lastMoveTestInfo.ColumnIndex], prev);
				}
			}
			else if (movingType == TableMovingType.RowMoving && ActiveRowIndex != -1 && lastMoveTestInfo != null && lastMoveTestInfo.RowIndex != -1 && CanMoveRow(ActiveRowIndex, lastMoveTestInfo.RowIndex))
			{
				// Moves the row object to the drop index. SortIndex is cleared so the manual order
				// is not re-sorted away.
				TableRow item = tableRows[ActiveRowIndex];
				tableRows.Remove(item);
				tableRows.Insert(lastMoveTestInfo.RowIndex, item);
				SortIndex = -1;
			}
		}
		catch
		{
		}
		finally
		{
			isSortingRectPressed = false;
			NativeControl.ReleaseMouseCapture();
			LastMouseDownInfo = null;
			movingType = TableMovingType.None;
			bg.IsDirty = true;
			isHorizontalScrollDragging = false;
			isVerticalScrollDragging = false;
		}
	}

	/// <summary>
	/// Allows a row move only between valid indices. While grouping is active, both rows must be
	/// data rows whose group values match, so a row cannot leave its group. Any exception yields
	/// false.
	/// </summary>
	private bool CanMoveRow(int fromIndex, int toIndex)
	{
		try
		{
			if (fromIndex < 0 || toIndex < 0)
			{
				return false;
			}
			if (fromIndex >= tableRows.Count || toIndex >= tableRows.Count)
			{
				return false;
			}
			if (GroupIndex != -1)
			{
				if (tableRows[fromIndex] is TableGroupRow || tableRows[toIndex] is TableGroupRow)
				{
					return false;
				}
				bool isIntGroup = ColumnDefinitions[fGroupIndex].ColumnType == TableComparingType.Int;
				if (GetGroupValue(tableRows[fromIndex], isIntGroup) != GetGroupValue(tableRows[toIndex], isIntGroup))
				{
					return false;
				}
			}
			return true;
		}
		catch
		{
			return false;
		}
	}

	[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
	public TableSelectionType TableSelectionType
	{
		get
		{
			return selectionType;
		}
		set
		{
			selectionType = value;
		}
	}

	private void RaiseSelectionChanged()
	{
		SelectionChanged?.Invoke(this, null);
	}

	protected void OnMouseDown(NativeMouseEventArgs e)
	{
		// Double and further clicks are ignored here.
		if (e.Clicks != 1)
		{
			return;
		}
		if (movingType == TableMovingType.ColumnMoving && (int)e.Button == 4194304)
		{
			return;
		}
		// Cleared on each press so the header release logic in OnMouseUp can tell a click from a
		// drag.
		columnMovingStarted = false;
		try
		{
			mouseDownLocation = e.Location;
			lastMousePosition = mouseDownLocation;
			TableHitTestInfo tableHitTestInfo = HitTest(e.Location);
			LastMouseDownInfo = tableHitTestInfo;
			ActiveColumnIndex = tableHitTestInfo.ColumnIndex;
			ActiveRowIndex = tableHitTestInfo.RowIndex;
			IsButtonEditItem = false;
			// With the button value 2097152 on an editable table, nothing more happens here; that
			// button is handled on mouse-up.
			if (ReadOnly || (int)e.Button != 2097152)
			{
				if (tableHitTestInfo.Zone == TableZone.VerticalScrollActiveZone)
				{
					isVerticalScrollDragging = true;
					movingType = TableMovingType.VerticalScroll;
					// Stores the gap between the current position and the Y-derived position, so
					// OnMouseMove can add it back and the thumb does not jump to the pointer.
					dragOffset = scrollPosition - scrollRange * e.Y / (scrollHeight - scrollThumbHeight);
					NativeControl.CaptureMouse();
				}
				else if (tableHitTestInfo.Zone == TableZone.TopScrollButton || tableHitTestInfo.Zone == TableZone.BottomScrollButton)
				{
					int position = ((tableHitTestInfo.Zone == TableZone.TopScrollButton) ? (scrollPosition - 1) : (scrollPosition + 1));
					if (CorrectScrollPosition(ref position))
					{
						if (UseSticking)
						{
							StickScrollPosition(position);
						}
						scrollPosition = position;
						bg.IsDirty = true;
					}
				}
				else if (tableHitTestInfo.Zone == TableZone.VerticalScroll)
				{
					// A click on the scroll track jumps proportionally and clamps to the last full
					// page. For example, scrollRange 100, height 200 and Y=150 give 75. With 30
					// visible rows, 75+30 ≥ 100, so the position becomes 70. The press then
					// continues as a thumb drag.
					int newPosition = scrollRange * e.Y / scrollHeight;
					if (newPosition < 0)
					{
						newPosition = 0;
					}
					else if (newPosition + visibleRowsCount >= scrollRange)
					{
						newPosition = scrollRange - visibleRowsCount;
					}
					if (CorrectScrollPosition(ref newPosition))
					{
						if (UseSticking)
						{
							StickScrollPosition(newPosition);
						}
						scrollPosition = newPosition;
						bg.IsDirty = true;
					}
					movingType = TableMovingType.VerticalScroll;
					dragOffset = scrollPosition - scrollRange * e.Y / (scrollHeight - scrollThumbHeight);
				}
				else if (tableHitTestInfo.Zone == TableZone.HorizontalScrollActiveZone)
				{
					isHorizontalScrollDragging = true;
					movingType = TableMovingType.HorizontalScroll;
					NativeControl.CaptureMouse();
				}
				else if (tableHitTestInfo.Zone == TableZone.HorizontalScroll)
				{
					MoveHorizontalScroll(e.Location.X - horizontalScrollThumbRect.Right - (int)(horizontalScrollOffset * horizontalScrollRatio));
				}
				else if (!ReadOnly && AllowColumnsResizing && (tableHitTestInfo.Zone == TableZone.HeaderGrid || (resizeColumnType == TableResizeColumnType.Grid && tableHitTestInfo.Zone == TableZone.Grid)))
				{
					// In autosize mode the last column cannot be resized, since there is nothing
					// after it to absorb the change.
					if (IsResizingColumnAllowed(tableHitTestInfo.ColumnIndex) && (lastColumnIndex != tableHitTestInfo.ColumnIndex || !Autosize))
					{
						movingType = TableMovingType.ColumnResize;
						ActiveColumnIndex = tableHitTestInfo.ColumnIndex;
						if (ActiveColumnIndex != -1)
						{
							// For a resize, dragOffset holds the starting width rather than a
							// scroll offset.
							dragOffset = tableColumns[ActiveColumnIndex].Width;
						}
						NativeControl.CaptureMouse();
					}
				}
				else if (!ReadOnly && tableHitTestInfo.Zone == TableZone.HeaderFilter && !LockFilter && AllowFilter)
				{
					global::System.Drawing.Point point = NativeControl.PointToScreen(e.X, e.Y);
					tableColumns[tableHitTestInfo.ColumnIndex].ShowFilterMenu(new global::System.Drawing.Point(point.X, point.Y));
				}
				else if (AllowSorting && tableHitTestInfo.ColumnIndex != -1 && (int)e.Button == 1048576 && tableColumns[tableHitTestInfo.ColumnIndex].SortingRect.Contains(e.X, e.Y))
				{
					// Only marks the glyph as pressed for drawing. Sorting itself happens on
					// mouse-up.
					isSortingRectPressed = true;
					bg.IsDirty = true;
				}
				else
				{
					movingType = TableMovingType.None;
					if (ReadOnly)
					{
						return;
					}
					NativeControl.CaptureMouse();
					ProcessRowClick(tableHitTestInfo, e);
					bg.IsDirty = true;
					RaiseSelectionChanged();
				}
			}
		}
		catch (Exception ex)
		{
			global::TradingPlatform.BusinessLayer.Core.Instance.Loggers.Log(ex, null, (global::TradingPlatform.BusinessLayer.LoggingLevel)2, null);
		}
	}

	/// <summary>
	/// Applies a click to a row. Group rows may start a group-cell edit or toggle expansion. Data
	/// rows update selectedItemIds according to the modifiers and may begin an in-place edit.
	/// keepSelection stops a click from clearing or unselecting rows that are already selected. A
	/// click off any row clears the selection unless the mode is AlwaysSelect.
	/// </summary>
	private void ProcessRowClick(TableHitTestInfo hitInfo, NativeMouseEventArgs mouseArgs, bool keepSelection = false)
	{
		if (hitInfo.RowIndex != -1)
		{
			if (tableRows[hitInfo.RowIndex] is TableGroupRow tableGroupRow && AllowCollapseGroupRows)
			{
				TableEditingInfo value = null;
				// A group cell is edited only on the button value 1048576 when editing info exists
				// for the column, and when the optional predicate, if set, accepts this group row
				// and column.
				bool canEdit = (int)mouseArgs.Button == 1048576 && GroupRowCellsEditingInfo.TryGetValue(hitInfo.ColumnIndex, out value);
				if (canEdit && groupRowPredicate != null && !groupRowPredicate(tableGroupRow, hitInfo.ColumnIndex))
				{
					canEdit = false;
				}
				if (canEdit)
				{
					BeginEditGroupRow(value, hitInfo.ColumnIndex, tableGroupRow);
					return;
				}
				if (selectionType != TableSelectionType.AlwaysSelect)
				{
					selectedItemIds.Clear();
				}
				TableGroupRow groupRow = (TableGroupRow)tableRows[hitInfo.RowIndex];
				if ((int)mouseArgs.Button == 2097152)
				{
					// This button selects every child of the group, except in single-line mode.
					if (TableSelectionType != TableSelectionType.OnlyOneSelectedLine)
					{
						foreach (TableRow childRow in groupRow.ChildRows)
						{
							SelectRow(childRow.item.ItemId);
						}
					}
				}
				else if (NativeControl.ModifierKeys == (NativeModifierKeys)4)
				{
					// With modifier value 4, the clicked group's current state decides whether all
					// groups collapse or all expand.
					if (groupRow.Expanded)
					{
						CollapseAll();
					}
					else
					{
						ExpandAll();
					}
				}
				else
				{
					groupRow.Toggle();
				}
				// Defers a scrollbar check, since expanding or collapsing changes the number of
				// visible rows.
				tableAction = CheckCurrentScrollBar;
			}
			else
			{
				if (!tableRows[hitInfo.RowIndex].Selectable)
				{
					return;
				}
				if (uncheckCheckedLineByClickOnIt)
				{
					bool isRowSelected = hitInfo.RowIndex >= 0 && tableRows[hitInfo.RowIndex].item != null && selectedItemIds.Contains(tableRows[hitInfo.RowIndex].item.ItemId);
					bool onlyOneLine = selectionType == TableSelectionType.OnlyOneSelectedLine;
					// Because | binds tighter than &&, this reads as (no modifier, or single-line
					// mode) and (more than one selected, or this row not selected). Clicking the
					// only selected row therefore keeps it, and the later Contains branch
					// unselects it.
					if ((NativeControl.ModifierKeys != (NativeModifierKeys)4 && NativeControl.ModifierKeys != (NativeModifierKeys)2) | onlyOneLine && (selectedItemIds.Count > 1 || !isRowSelected))
					{
						selectedItemIds.Clear();
					}
				}
				else if ((NativeControl.ModifierKeys != (NativeModifierKeys)4 && NativeControl.ModifierKeys != (NativeModifierKeys)2) || selectionType == TableSelectionType.OnlyOneSelectedLine)
				{
					if (!keepSelection)
					{
						selectedItemIds.Clear();
					}
				}
				// Modifier value 2 selects a range. The first selected id is the anchor, and ids
				// are added from the anchor towards the clicked row inclusive, skipping hidden,
				// filtered or unselectable rows. For example, anchor 2 and click 5 add rows 2, 3,
				// 4, 5. The anchor is added first, so it stays the anchor for the next range click
				// as long as it qualifies.
				if (NativeControl.ModifierKeys == (NativeModifierKeys)2 && selectedItemIds.Count > 0)
				{
					int anchorIndex = tableRows.IndexOf(rowsById[selectedItemIds[0]]);
					if (anchorIndex != -1)
					{
						selectedItemIds.Clear();
						int clickedIndex = hitInfo.RowIndex;
						int step = ((clickedIndex >= anchorIndex) ? 1 : (-1));
						while (clickedIndex + step != anchorIndex)
						{
							if (tableRows[anchorIndex].item != null && tableRows[anchorIndex].Visible && tableRows[anchorIndex].Selectable && tableRows[anchorIndex].VisibleByGrouping && tableRows[anchorIndex].VisibleBySearching)
							{
								selectedItemIds.Add(tableRows[anchorIndex].item.ItemId);
							}
							anchorIndex += step;
						}
					}
				}
				else if (selectedItemIds.Contains(tableRows[hitInfo.RowIndex].item.ItemId))
				{
					if (!keepSelection)
					{
						selectedItemIds.Remove(tableRows[hitInfo.RowIndex].item.ItemId);
					}
				}
				else
				{
					selectedItemIds.Add(tableRows[hitInfo.RowIndex].item.ItemId);
				}
				// Fires for every click on a selectable data row, including clicks with no column.
				CellClicked?.Invoke(this, hitInfo.ColumnIndex, hitInfo.RowIndex);
				if (hitInfo.ColumnIndex == -1 || (int)mouseArgs.Button != 1048576)
				{
					return;
				}
				TableCell tableCell = tableRows[hitInfo.RowIndex].cells[hitInfo.ColumnIndex];
				// In-place editing needs an editable table and cell, editing info and a visible
				// column. The zone under the click point is set before BeginEdit so editing starts
				// in that part of the cell.
				if (ReadOnly || tableCell.ReadOnly || tableCell.QuickTableEditingInfo == null || !columns[hitInfo.ColumnIndex].visible)
				{
					return;
				}
				global::System.Drawing.Point point = new global::System.Drawing.Point(mouseArgs.X, mouseArgs.Y);
				int zone = tableCell.QuickTableEditingInfo.GetZone(point);
				tableCell.QuickTableEditingInfo.ActiveZone = zone;
				BeginEdit(tableCell.QuickTableEditingInfo, tableCell, tableRows[hitInfo.RowIndex]);
			}
		}
		else if (selectionType != TableSelectionType.AlwaysSelect)
		{
			selectedItemIds.Clear();
		}
	}
}
