/*
 * Handles the table's editing, column-menu and row-upkeep work. It draws editing buttons in
 * colours that depend on their state, and it starts edits for checkbox, link, button and
 * plugin-editor cells. It also resets and rebuilds rows and columns, scrolls so that a row comes
 * into view, re-sorts rows and measures column widths. Edit state is held in editFlag and
 * isEditing: BeginEdit sets editFlag and may open an editor plugin whose callback is Edit, and
 * EndEdit closes secondaryPlugin and clears IsEditing. Most methods set bg.IsDirty to ask for a
 * repaint instead of drawing at once, and Initialize calls ClearAll before it rebuilds the
 * columns.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Table
{
    using System;
    using System.Collections.Generic;
    using System.Collections.Immutable;
    using System.Drawing;
    using System.Linq;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.DataBinding.Extensions;
    using TradingPlatform.BusinessLayer.Utils;
    using TradingPlatform.PresentationLayer.Plugins;
    using TradingPlatform.PresentationLayer.Plugins.Options;
    using TradingPlatform.PresentationLayer.Plugins.Options.Elements;

    public partial class Table : BackgroundRenderer, IDisposable, ICustomizable, IColumnDefinitionProvider
    {
        /// <summary>
        /// The base version allows any pair of indices. An override can return false to refuse the
        /// switch.
        /// </summary>
        protected virtual bool IsSwitchingColumnsValid(int index1, int index2)
        {
            return true;
        }

        /// <summary>
        /// The base version allows every column to be resized. An override can return false for a
        /// given index.
        /// </summary>
        protected virtual bool IsResizingColumnAllowed(int columnIndex)
        {
            return true;
        }

        #region AllowGroupRowEditingInfo
        /// <summary>
        /// Handlers are stored in the multicast groupRowPredicate. If several are added, invoking
        /// the combined Func returns only the last handler's result.
        /// </summary>
        public event Func<TableGroupRow, int, bool> AllowGroupRowEditingInfo
        {
            add { this.groupRowPredicate += value; }
            remove { this.groupRowPredicate -= value; }
        }
        #endregion

        #region GetValueForGroupRowEditingInfo
        /// <summary>
        /// Stored in groupRowValueSelector. As with any multicast Func, only the last handler's
        /// return value survives an invocation.
        /// </summary>
        public event Func<TableGroupRow, int, object> GetValueForGroupRowEditingInfo
        {
            add { this.groupRowValueSelector += value; }
            remove { this.groupRowValueSelector -= value; }
        }
        #endregion

        #region DrawEditingButton

        /// <summary>
        /// Three things choose the colours: whether the button is glyph-only, whether
        /// colorDefaultButton (selected) is set, and whether the button is disabled, hovered or
        /// normal. Glyph-only buttons draw ButtonGlyph into rect with the icon font and ignore
        /// font, text, stringFormat and iconRect. Text buttons draw into iconRect, but the hover
        /// test still uses rect.
        /// </summary>
        private void DrawEditingButton(Graphics g, TableEditingInfo info, Rectangle rect, bool colorDefaultButton, Font font, string text, StringFormat stringFormat, Rectangle iconRect)
        {
            TableItemStyle tableItemStyle;
            if (info.OnlyImageForButton)
            {
                // Uses commonItemStyle when the editing info has no CustomGlyphButtonStyle of its
                // own.
                tableItemStyle = info.CustomGlyphButtonStyle != null ? info.CustomGlyphButtonStyle : this.commonItemStyle;
                if (colorDefaultButton)
                {
                    if (info.IsDisabled)
                    {
                        g.DrawString(info.ButtonGlyph, Plugins.Resources.Fonts.IconsFont12, new SolidBrush(tableItemStyle.SelectedFontDisabled), rect, StringFormatCenterCenter);
                    }
                    else
                    {
                        // Hover comes from the last recorded mouse-move point, so a repaint shows
                        // the hover state as of the most recent move.
                        if (rect.Contains(this.lastPointMove))
                        {
                            g.DrawString(info.ButtonGlyph, Plugins.Resources.Fonts.IconsFont12, new SolidBrush(tableItemStyle.SelectedFontHovered), rect, StringFormatCenterCenter);

                        }
                        else
                        {
                            g.DrawString(info.ButtonGlyph, Plugins.Resources.Fonts.IconsFont12, new SolidBrush(tableItemStyle.SelectedFontNormal), rect, StringFormatCenterCenter);
                        }
                    }
                }
                else
                {
                    if (info.IsDisabled)
                    {
                        g.DrawString(info.ButtonGlyph, Plugins.Resources.Fonts.IconsFont12, new SolidBrush(tableItemStyle.FontDisabled), rect, StringFormatCenterCenter);
                    }
                    else
                    {
                        if (rect.Contains(this.lastPointMove))
                        {
                            g.DrawString(info.ButtonGlyph, Plugins.Resources.Fonts.IconsFont12, new SolidBrush(tableItemStyle.FontHovered), rect, StringFormatCenterCenter);
                        }
                        else
                        {
                            g.DrawString(info.ButtonGlyph, Plugins.Resources.Fonts.IconsFont12, new SolidBrush(tableItemStyle.FontNormal), rect, StringFormatCenterCenter);
                        }
                    }
                }
            }
            else
            {
                TableButtonItemStyle buttonStyle;
                // Buy, Sell and Warning each map to their own style. Any other ButtonColor value
                // falls back to btnStyle.
                switch (info.ButtonColor)
                {
                    case TableEditingInfoButtonColor.Buy:
                        buttonStyle = this.buyBtnStyle;
                        break;
                    case TableEditingInfoButtonColor.Sell:
                        buttonStyle = this.sellBtnStyle;
                        break;
                    case TableEditingInfoButtonColor.Warning:
                        buttonStyle = this.warningBtnStyle;
                        break;
                    default:
                        buttonStyle = this.btnStyle;
                        break;
                }

                // Unlike the glyph path, selected colours here also require a TableSelectionType
                // other than None. With no selection type, a selected button is drawn with the
                // normal colours.
                if (colorDefaultButton && this.TableSelectionType != TableSelectionType.None)
                {
                    if (info.IsDisabled)
                    {
                        Utils.DrawStringCenterCenter(g, iconRect, text, font, new SolidBrush(buttonStyle.SelectedBackGroundColorDisabled), new Pen(buttonStyle.SelectedBorderColorDisabled), buttonStyle.SelectedFontDisabled, stringFormat, 1);
                    }
                    else
                    {
                        if (rect.Contains(this.lastPointMove))
                        {
                            Utils.DrawStringCenterCenter(g, iconRect, text, font, new SolidBrush(buttonStyle.SelectedBackGroundColorHover), new Pen(buttonStyle.SelectedBorderColorHover), buttonStyle.SelectedFontHovered, stringFormat, 1);

                        }
                        else
                        {
                            Utils.DrawStringCenterCenter(g, iconRect, text, font, new SolidBrush(buttonStyle.SelectedBackGroundColorNormal), new Pen(buttonStyle.SelectedBorderColorNormal), buttonStyle.SelectedFontNormal, stringFormat, 1);
                        }
                    }
                }
                else
                {
                    if (info.IsDisabled)
                    {
                        Utils.DrawStringCenterCenter(g, iconRect, text, font, new SolidBrush(buttonStyle.BackGroundColorDisabled), new Pen(buttonStyle.BorderColorDisabled), buttonStyle.FontDisabled, stringFormat, 1);
                    }
                    else
                    {
                        if (rect.Contains(this.lastPointMove))
                        {
                            Utils.DrawStringCenterCenter(g, iconRect, text, font, new SolidBrush(buttonStyle.BackGroundColorHover), new Pen(buttonStyle.BorderColorHover), buttonStyle.FontHovered, stringFormat, 1);

                        }
                        else
                        {
                            Utils.DrawStringCenterCenter(g, iconRect, text, font, new SolidBrush(buttonStyle.BackGroundColorNormal), new Pen(buttonStyle.BorderColorNormal), buttonStyle.FontNormal, stringFormat, 1);
                        }
                    }
                }
            }
        }
        #endregion

        #region NoDataMode
        public bool NoDataMode
        {
            get { return this.noDataMode; }
            set { this.noDataMode = value; }
        }
        #endregion

        #region CalcElementsPositions
        /// <summary>
        /// Integer division gives the number of whole rows that fit, minus one when the header row
        /// takes space. Example: scrollHeight 230, rowHeight 20 and headers shown give 230 / 20 =
        /// 11, minus 1, so 10. rowHeight must not be zero, or the division throws
        /// DivideByZeroException. CleanRows runs after the new count is stored.
        /// </summary>
        private void CalcElementsPositions()
        {
            this.visibleRowsCount = this.scrollHeight / this.rowHeight - (this.ShowHeaders ? 1 : 0);
            this.CleanRows();
        }
        #endregion
        #region ColumnVisibleChangedHandler
        /// <summary>
        /// Passes the column index to ColumnVisibleChanged subscribers. It does nothing when there
        /// are none.
        /// </summary>
        public void CallColumnVisibleChanged(int index)
        {
            if (this.ColumnVisibleChanged != null)
            {
                this.ColumnVisibleChanged(this, index);
            }
        }
        #endregion

        public bool IsEditing
        {
            get
            {
                return this.isEditing;
            }
            set
            {
                this.isEditing = value;
            }
        }

        public event EditItemHandler AfterEditItem
        {
            add { this.editItemHandler += value; }
            remove { this.editItemHandler -= value; }
        }


        public event ButtonClickedItemHandler AfterButtonItem
        {
            add { this.buttonClickedItemHandler += value; }
            remove { this.buttonClickedItemHandler -= value; }
        }

        public event Action<TableGroupRow, int> AfterGroupRowButtonItem
        {
            add { this.groupRowAction += value; }
            remove { this.groupRowAction -= value; }
        }


        /// <summary>
        /// editFlag changes only when applyObj is a boxed bool. Null or any other type keeps the
        /// value that BeginEdit set (true). ClearAll calls this with false to throw an edit away.
        /// </summary>
        public void EndEdit(object applyObj)
        {
            if (applyObj is bool apply)
            {
                this.editFlag = apply;
            }
            // Closes an open editor window before IsEditing is cleared. A secondaryPlugin that is
            // not a Plugin is left alone.
            if (this.secondaryPlugin is Plugin plugin)
            {
                plugin.Window.Close(PluginClosingContext.Unknown);
            }
            IsEditing = false;
        }

        /// <summary>
        /// Sets editFlag to true first, then acts according to the info's ControlType. EditPlugin
        /// opens a separate editor window. CheckBox reports the toggled value. Link and Button
        /// notify buttonClickedItemHandler and run the info's command. The method returns null on
        /// every path.
        /// </summary>
        public Renderer BeginEdit(TableEditingInfo info, TableCell cell, TableRow row)
        {
            this.editFlag = true;

            // This branch reads cell.DisplayRectangle, so cell must be non-null whenever info asks
            // for the plugin editor.
            if (info is not null && info.ControlType == ControlType.EditPlugin)
            {
                var settingItem = info.GetSettingItem();
                var point = this.PointToScreen(cell.DisplayRectangle.X, cell.DisplayRectangle.Y);
                // Raises the editor two pixels above the cell's top-left corner in screen
                // coordinates.
                point.Y -= 2;

                if (this.cellValueSelector != null)
                {
                    // A ProcessCellValueBeforeEdit subscriber can replace the value given to the
                    // editor. Without one, the raw cell.Value is used.
                    settingItem.Value = this.cellValueSelector(cell, row);
                }
                else
                {
                    settingItem.Value = cell.Value;
                }

                // Window width is the cell width with a floor of 70 and the height is fixed at 30.
                // Example: a 50 px cell gets a 70 px editor and a 120 px cell gets 120 px. The
                // command's result goes to Edit, and Shutdown is passed under the
                // IgnoreTreeToolbarEditMode key.
                Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
                {
                    Name = QuickTableNativeParams.ExcelEditorPluginAlias,
                    Parameters = new PluginParameters()
                    .Add(QuickTableNativeParams.StoredData, settingItem)
                    .Add(QuickTableNativeParams.WindowLocation, point)
                    .Add(QuickTableNativeParams.WindowSize, new Size(Math.Max(cell.DisplayRectangle.Width, 70), 30))
                    .Add(QuickTableNativeParams.WindowOwner, this.OwnerPlugin)
                    .Add(QuickTableNativeParams.IgnoreTreeToolbarEditMode, new Action<object>(this.Shutdown)),
                    CommandCallback = this.Edit
                });
            }

            // After the EditPlugin branch, the later ControlType checks match nothing, so that
            // case also ends by returning null.
            if (info is null)
            {
                return null;
            }

            if (info.ControlType == ControlType.CheckBox)
            {
                if (this.editItemHandler != null)
                {
                    // Handlers get the negated current value and a trailing -1. cell.Value must be
                    // a boxed bool: any other type throws InvalidCastException, and null throws
                    // NullReferenceException on unboxing.
                    this.editItemHandler(this, row.item, row.cells.IndexOf(cell), !(bool)cell.Value, -1);
                }

                // The command gets the cell's value before the toggle, not the negated value given
                // to the handler.
                info.TryExecuteCommand(new TableCommandParameters(this, row, cell.Value));
            }
            else if (info.ControlType == ControlType.Link)
            {
                // When ActiveZone is -1, the click neither notifies buttonClickedItemHandler nor
                // runs the command.
                if (cell.QuickTableEditingInfo.ActiveZone != -1)
                {
                    if (this.buttonClickedItemHandler != null)
                    {
                        this.buttonClickedItemHandler(row.item, row.cells.IndexOf(cell));
                    }

                    info.TryExecuteCommand(new TableCommandParameters(this, row, row?.item?.DataObject));
                }
            }
            else if (info.ControlType == ControlType.Button)
            {
                // Only buttons that are actually drawn (IsDrawControl) react. IsButtonEditItem is
                // set after the handler and the command have run.
                if (info.IsDrawControl)
                {
                    if (this.buttonClickedItemHandler != null)
                    {
                        this.buttonClickedItemHandler(row.item, row.cells.IndexOf(cell));
                    }

                    info.TryExecuteCommand(new TableCommandParameters(this, row, row?.item?.DataObject));

                    this.IsButtonEditItem = true;
                }
            }

            return null;
        }

        /// <summary>
        /// The group-row version of BeginEdit. CheckBox and Button both call groupRowAction with
        /// the row and the index, then run the command with a null value, and only when
        /// IsDrawControl is set. Only Button sets IsButtonEditItem. Other control types do nothing,
        /// and the method always returns null.
        /// </summary>
        public Renderer BeginEditGroupRow(TableEditingInfo info, int index, TableGroupRow row)
        {
            if (info is null)
            {
                return null;
            }

            if (info.ControlType == ControlType.CheckBox)
            {
                if (info.IsDrawControl)
                {
                    if (this.groupRowAction != null)
                    {
                        this.groupRowAction(row, index);
                    }

                    info.TryExecuteCommand(new TableCommandParameters(this, row, null));
                }
            }
            else if (info.ControlType == ControlType.Button)
            {
                if (info.IsDrawControl)
                {
                    if (this.groupRowAction != null)
                    {
                        this.groupRowAction(row, index);
                    }

                    info.TryExecuteCommand(new TableCommandParameters(this, row, null));

                    this.IsButtonEditItem = true;
                }
            }

            return null;
        }

        #region ProcessCellValueBeforeEdit

        /// <summary>
        /// Handlers are kept in cellValueSelector, which BeginEdit invokes to fill the editor's
        /// value. With several handlers, the last one's result wins.
        /// </summary>
        public event Func<TableCell, TableRow, object> ProcessCellValueBeforeEdit
        {
            add { this.cellValueSelector += value; }
            remove { this.cellValueSelector -= value; }
        }

        #endregion

        #region Clean, Init
        /// <summary>
        /// Resets the table to empty. It cancels any edit with false, disposes and clears every
        /// row, clears the group and visible-row lists and the alert cache, resets the scroll
        /// position and sticky row, and flags a repaint and an info refresh. It then invokes
        /// rowRemoved.
        /// </summary>
        public void ClearAll()
        {
            // The dictionary is replaced, not cleared. Once it is empty, CleanSortedSymbols drops
            // every selected id.
            this.rowsLocker = new Dictionary<string, TableRow>();
            if (this.IsEditing)
            {
                this.EndEdit(false);
            }
            SuspendDrawing = true;
            // An exception from any Dispose is swallowed and ends the loop at that row. The rows
            // collection is still cleared below.
            try
            {
                for (var i = 0; i < this.rows.Count; i++)
                {
                    this.rows[i].Dispose();
                }
            }
            catch { }

            if (alerts != null)
            {
                alerts.ClearCache();
            }
            this.rows.Clear();
            this.scrollPosition = 0;
            this.groupRows.Clear();
            this.lastVisibleRows.Clear();
            // Drawing is resumed only after all collections are emptied, so no paint sees a
            // half-cleared table.
            SuspendDrawing = false;
            bg.IsDirty = true;
            NeedUpdateInfo = true;
            this.LastMouseDownInfo = null;
            this.stickyRow = null;
            this.stickyRowIndex = 0;
            this.rowRemoved?.Invoke();
        }

        /// <summary>
        /// AssociatedItem is set before ClearAll runs. A null item leaves the table with no
        /// columns, and ColumnDefinitions keeps its previous array. Otherwise one TableColumn is
        /// built per definition, with DisplayIndex equal to its position. The three updates that
        /// follow run only after every column exists.
        /// </summary>
        public void Initialize(TableItem item, object app)
        {
            this.AssociatedItem = item;
            ClearAll();
            this._columns.Clear();

            if (item is null)
            {
                return;
            }

            int columnCount = item.ColumnCount;
            this.ColumnDefinitions = new TableColumnDefinition[columnCount];
            for (int i = 0; i < columnCount; i++)
            {
                TableColumnDefinition definition = item.GetColumnDefinition(i);
                this.ColumnDefinitions[i] = definition;
                TableColumn tcolumn = new TableColumn(this, definition) { DisplayIndex = i };
                this._columns.Add(tcolumn);
            }

            this.UpdateForceUpdateColumns();

            this.UpdateSortedColumns();

            this.UpdateHeaderContextMenu();
        }
        #endregion

        #region UpdateContextMenu

        /// <summary>
        /// Rebuilds the header menu from a sorted copy of the columns, so the columns' own order is
        /// not changed. Hidden columns and columns with VisibleInHeaderContextMenu off are left
        /// out. Each item's check mark mirrors Visible. Any exception is swallowed and can leave
        /// the menu partly built.
        /// </summary>
        public virtual void UpdateHeaderContextMenu()
        {
            try
            {
                this.HeaderContextMenu.Items.Clear();

                List<TableColumn> listTableColumn = new List<TableColumn>(this.columns);

                listTableColumn.Sort(new TableColumnInMenuComparer());

                for (int index = 0; index < listTableColumn.Count; index++)
                {
                    if (!listTableColumn[index].Hidden && listTableColumn[index].VisibleInHeaderContextMenu)
                    {
                        NativeMenuItem item = new NativeMenuItem
                        {
                            Text = listTableColumn[index].HeaderText,
                            Tag = listTableColumn[index],
                            IsCheckable = true,
                            Checked = listTableColumn[index].Visible,
                            Action = HeaderContextMenu_ItemClicked,
                            ClickType = NativeMenuClickType.Classic
                        };

                        // A separator goes before any listed column marked beginGroup, including
                        // the first one.
                        if (listTableColumn[index].beginGroup)
                        {
                            HeaderContextMenu.Items.Add(new NativeMenuSeparator());
                        }

                        HeaderContextMenu.Items.Add(item);
                    }
                }
            }
            catch { }
        }

        /// <summary>
        /// Toggles the tagged column's visibility, makes the check mark match the result and flags
        /// a repaint. Items whose Tag is not a TableColumn are ignored.
        /// </summary>
        protected virtual void HeaderContextMenu_ItemClicked(NativeMenuItem item)
        {
            if (item == null)
            {
                return;
            }
            // When only one non-hidden column is visible and the item arrives unchecked, the check
            // is put back and nothing changes. Example: with two visible columns, unchecking one
            // hides it, but unchecking the last one is reverted.
            if (columns.Where(x => !x.Hidden && x.visible).Count() == 1 && !item.Checked)
            {
                item.Checked = true;
                return;
            }
            if (item is not null && item.Tag != null)
            {
                TableColumn tagColumn = item.Tag as TableColumn;

                if (tagColumn != null)
                {
                    // The toggle flips the column's current visible field rather than following
                    // item.Checked. The menu check is then set from the result.
                    tagColumn.Visible = !tagColumn.visible;
                    item.Checked = tagColumn.Visible;
                    bg.IsDirty = true;
                }
            }
        }
        #endregion

        #region EnsureVisibleRow

        public event QuickTableBeforeScrollingHandler BeforeScrollingRow
        {
            add { this.beforeScrollingHandler += value; }
            remove { this.beforeScrollingHandler -= value; }
        }


        /// <summary>
        /// Acts only when the row is last in rows or was not among the last visible rows. It turns
        /// the row into its ordinal among visible rows, then scrolls either up, so the row becomes
        /// the top row, or down, so it becomes the bottom row. When ungrouped, a BeforeScrollingRow
        /// handler can take over the scroll. When grouped, the enclosing collapsed group is
        /// expanded.
        /// </summary>
        public void EnsureVisibleRow(TableRow row)
        {
            if (row == null)
            {
                return;
            }

            if ((this.rows.IndexOf(row) == this.rows.Count - 1) || !this.lastVisibleRows.Contains(row))
            {
                int visibleRowCount = 0;
                TableGroupRow lastGroupRow = null;

                // Counts rows that are Visible and VisibleByGrouping, up to and including the
                // target. It also remembers the last group row met on the way. If the row is not
                // in rows, the count covers the whole list.
                for (int i = 0; i < this.rows.Count; i++)
                {
                    if (this.rows[i] is TableGroupRow groupRow)
                    {
                        lastGroupRow = groupRow;
                    }
                    if (this.rows[i].Visible && this.rows[i].VisibleByGrouping)
                    {
                        visibleRowCount++;
                    }

                    if (this.rows[i] == row)
                    {
                        break;
                    }
                }

                if (visibleRowCount == -1)
                {
                    return;
                }

                // Zero-based visible ordinal. Example: the target is the fifth visible row, so the
                // index is 4. If the target itself is hidden, this points at the visible row
                // before it.
                int targetRowIndex = visibleRowCount - 1;

                if (GroupIndex == -1)
                {
                    if (targetRowIndex < this.scrollPosition)
                    {
                        QuickTableScrollingParams args = null;
                        // args is assigned inside the argument list. With no subscriber, ?. skips
                        // evaluating that list, so args stays null and the default scroll runs.
                        this.beforeScrollingHandler?.Invoke(this, args = new QuickTableScrollingParams(true));
                        if (args == null || !args.Processed)
                        {
                            int rowStartPosition = targetRowIndex;
                            if (IsCorrectPosition(ref rowStartPosition))
                            {
                                this.scrollPosition = rowStartPosition;
                                bg.IsDirty = true;
                            }
                        }
                    }
                    else
                    {
                        QuickTableScrollingParams args = null;
                        this.beforeScrollingHandler?.Invoke(this, args = new QuickTableScrollingParams(false));
                        if (args == null || !args.Processed)
                        {
                            // Places the target on the last visible line, allowing one more line
                            // when a total row is drawn outside the scroll area. Example: index
                            // 30, 10 visible rows, no total: 30 - 10 + 1 = 21, so rows 21 to 30
                            // show.
                            var rowStartPosition = targetRowIndex - this.visibleRowsCount + ((!this.IsIncludeTotalInScrollRender && this.showTotal) ? 2 : 1);
                            if (IsCorrectPosition(ref rowStartPosition))
                            {
                                this.scrollPosition = rowStartPosition;
                                bg.IsDirty = true;
                            }
                        }
                    }
                }
                else
                {
                    // The grouped path scrolls with no BeforeScrollingRow notification.
                    var targetIndex = targetRowIndex;
                    if (targetIndex < this.scrollPosition)
                    {
                        if (IsCorrectPosition(ref targetIndex))
                        {
                            this.scrollPosition = targetIndex;
                            bg.IsDirty = true;
                        }
                    }
                    else
                    {
                        // This equals targetIndex - visibleRowsCount. Example: index 30 becomes
                        // 31, then 5 + (31 - 5 - 10) = 21, the same start as the ungrouped case
                        // with no total.
                        targetIndex = targetIndex + 1;
                        var rowStartPosition = this.scrollPosition + (targetIndex - this.scrollPosition - this.visibleRowsCount);
                        if (IsCorrectPosition(ref rowStartPosition))
                        {
                            this.scrollPosition = rowStartPosition;
                            bg.IsDirty = true;
                        }
                    }

                    // Expands the group row met last before the target, so the target shows after
                    // the scroll. The scroll position was worked out before the expansion.
                    if (lastGroupRow != null && !lastGroupRow.Expanded)
                    {
                        lastGroupRow.Toggle();
                        bg.IsDirty = true;
                    }
                }
            }
        }

        /// <summary>
        /// Clamps a requested start position to the scroll range and returns true only when the
        /// clamped value differs from the current scrollPosition. This lets callers skip redundant
        /// updates. val adds one line for a total row drawn outside the scroll area and one for a
        /// visible horizontal scrollbar.
        /// </summary>
        private bool IsCorrectPosition(ref int position)
        {
            var val = !this.IsIncludeTotalInScrollRender && this.showTotal ? 1 : 0;
            if (this._isContentHorisontalScrollbarVisible)
            {
                val++;
            }

            // Keeps the window from running past the end. Example: scrollRange = 50, val = 1 and 10 rows
            // per page turn a requested start of 45 into 41.
            if (position + this.visibleRowsCount >= this.scrollRange + val)
            {
                position = this.scrollRange + val - this.visibleRowsCount;
            }

            // Runs after the end clamp. When the range is shorter than a page, the end clamp gives
            // a negative start and this pins it to 0.
            if (position < 0)
            {
                position = 0;
            }

            return this.scrollPosition != position;
        }
        #endregion

        #region CleanSortedColumns

        /// <summary>
        /// Drops selected ids that no longer have a key in rowsLocker, then calls AddRows unless
        /// suppressAddRows is set. When no ids are selected, it returns before AddRows is reached.
        /// </summary>
        private void CleanSortedSymbols()
        {
            if (this.selectedItemIds.Count == 0)
            {
                return;
            }

            if (this.rowsLocker.Count == 0)
            {
                this.selectedItemIds.Clear();
            }
            else
            {
                // Matching ids are collected first and removed afterwards, so the list is not
                // changed while it is being indexed. An id listed twice is collected twice, and
                // both copies are removed.
                List<string> areRemoved = new List<string>();
                for (int i = 0; i < this.selectedItemIds.Count; i++)
                {
                    if (!this.rowsLocker.ContainsKey(this.selectedItemIds[i]))
                    {
                        areRemoved.Add(this.selectedItemIds[i]);
                    }
                }
                for (int i = 0; i < (areRemoved as IList<string>).Count; i++)
                {
                    this.selectedItemIds.Remove(areRemoved[i]);
                }
            }

            if (!this.suppressAddRows)
            {
                AddRows();
            }
        }
        #endregion

        #region Resort
        /// <summary>
        /// Returns early, with no repaint flag, when SortIndex is -1 or drawing is suspended.
        /// Otherwise it sorts a copy with TableRowComparer and swaps in the sorted list whole. If
        /// sorting throws, rows keeps the old list, and the repaint is still flagged.
        /// </summary>
        public void Resort()
        {
            try
            {
                if ((this.SortIndex == -1) || this.suspendDrawing)
                {
                    return;
                }
                // Locks on rowsLocker, the same field that ClearAll replaces with a new
                // dictionary.
                lock (this.rowsLocker)
                {
                    var sortedRows = new List<TableRow>(this.rows.ToArray());
                    sortedRows.Sort(new TableRowComparer(this));
                    this.rows = sortedRows;
                }
            }
            catch { }
            bg.IsDirty = true;
        }
        #endregion

        #region GetRowsCount
        /// <summary>
        /// Counts rows by one of four tests. Any other TableRowType returns 0. Visible needs
        /// Visible, VisibleByGrouping and VisibleBySearching. VisibleByFilter needs only Visible.
        /// Displayed uses IsDisplayed. CountFiltered skips group rows and ignores grouping, so data
        /// rows inside collapsed groups still count.
        /// </summary>
        public int GetRowsCount(TableRowType rowType)
        {
            int counter = 0;
            if (rowType == TableRowType.Visible)
            {
                for (int i = 0; i < this.rows.Count; i++)
                {
                    if (this.rows[i].Visible && this.rows[i].VisibleByGrouping && this.rows[i].VisibleBySearching)
                    {
                        counter++;
                    }
                }
            }
            else if (rowType == TableRowType.VisibleByFilter)
            {
                for (int i = 0; i < this.rows.Count; i++)
                {
                    if (this.rows[i].Visible)
                    {
                        counter++;
                    }
                }
            }
            else if (rowType == TableRowType.Displayed)
            {
                for (int i = 0; i < this.rows.Count; i++)
                {
                    if (this.rows[i].IsDisplayed)
                    {
                        counter++;
                    }
                }
            }
            else if (rowType == TableRowType.CountFiltered)
            {
                for (int i = 0; i < this.rows.Count; i++)
                {
                    if (this.rows[i] is not TableGroupRow && this.rows[i].Visible && this.rows[i].VisibleBySearching)
                    {
                        counter++;
                    }
                }
            }
            return counter;
        }
        #endregion

        /// <summary>
        /// Refills only the given column index in each data row from that row's own item. Group
        /// rows are skipped.
        /// </summary>
        public void FillNewVisibleColumn(int index, bool checkAlert)
        {
            for (int i = 0; i < this.rows.Count; i++)
            {
                TableRow row = this.rows[i];
                if (row is not TableGroupRow)
                {
                    row.FillRowByItem(row.item, new int[] { index }, checkAlert);
                }
            }
        }

        /// <summary>
        /// Sets the width of each column that is not hidden and is visible. The width is the
        /// largest of the header text and the FormattedValue of every visible data row, each
        /// measured with the column's font or the table font, plus 20 px. The method returns the
        /// sum of those widths. Example: header 60 px and cells 45 and 88 px give 108. A row's
        /// cells must line up with _columns by index.
        /// </summary>
        private int MeasureColumn(System.Drawing.Graphics g)
        {
            int tableWidth = 0;
            try
            {
                for (int j = 0; j < this._columns.Count; j++)
                {
                    TableColumn column = this._columns[j];
                    if (!column.Hidden && column.visible)
                    {
                        // The cast truncates the measured float width before the padding is added.
                        int maxWidth = (int)g.MeasureString(column.HeaderText, column.Font ?? Font).Width + 20;

                        if (this.rows.Count > 0)
                        {
                            for (int i = 0; i < this.rows.Count; i++)
                            {
                                var row = this.rows[i];
                                if (row is not TableGroupRow && row.Visible)
                                {
                                    int cellWidth = (int)g.MeasureString(row.cells[j].FormattedValue, column.Font ?? Font).Width + 20;
                                    if (cellWidth > maxWidth)
                                    {
                                        maxWidth = cellWidth;
                                    }
                                }
                            }
                        }

                        column.Width = maxWidth;
                        tableWidth += (int)column.Width;
                    }
                }
                // If an exception is swallowed, the repaint flag is not set and the sum so far is
                // returned. isAutoSizeDirty is cleared either way.
                bg.IsDirty = true;
            }
            catch { }
            this.isAutoSizeDirty = false;
            return tableWidth;
        }

        #region AutoWidth
        /// <summary>
        /// Records the request and flags a repaint without measuring anything. Column widths change
        /// only when autoWidthRequested is acted on.
        /// </summary>
        public void AutoWidth()
        {
            this.autoWidthRequested = true;
            bg.IsDirty = true;
        }
        #endregion

        #region GroupIndex

        /// <summary>
        /// -1 means no grouping, and EnsureVisibleRow takes its ungrouped path on that value. Every
        /// set calls UpdateForceUpdateColumns, even when the value does not change.
        /// </summary>
        public int GroupIndex
        {

            get
            {
                return this.fGroupIndex;
            }
            set
            {
                this.fGroupIndex = value;
                UpdateForceUpdateColumns();
            }
        }
        #endregion
    }
}
