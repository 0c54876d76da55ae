using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.CustomActions.Table;
using TradingPlatform.PresentationLayer.Renderers.ScrollBar;

namespace TradingPlatform.PresentationLayer.Renderers.Table;

/// <summary>
/// The grid's state partial, absent from the repository and written from the other partials: the row and
/// column lists under the names the partials use, the scroll model (scrollPosition is the index, among the
/// rows visible by filter, grouping and search, of the first row shown; scrollRange is how many such rows
/// there are; visibleRowsCount how many fit one page), the paint resources, and the selection.
/// </summary>
public partial class Table
{
    #region Rows and columns under the names the partials use
    public List<TableColumn> columns => _columns;
    private List<TableColumn> tableColumns => _columns;
    private List<TableColumn> orderedColumns => _columns;
    private List<TableRow> tableRows => rows;
    private List<TableRow> _rowsArray => rows;
    private Dictionary<string, TableRow> rowsById => rowsLocker;
    private List<string> selectedItemIds;
    private List<string> checkedList => selectedItemIds;
    private List<TableRow> lastVisibleRows = new List<TableRow>();
    /// <summary>Columns whose values a group row shows in its own cells.</summary>
    public List<int> Grouping = new List<int>();
    public TableMonitoringNewColumns MonitoringNewColumns => tableMonitoringConfiguration;
    #endregion

    #region Layout and scroll state
    private int rowHeight = 19;
    public int RowHeight { get => rowHeight; set => rowHeight = value; }
    public bool ShowHeaders = true;
    public bool HeaderVisible { get => ShowHeaders; set => ShowHeaders = value; }
    public bool IsIncludeTotalInScrollRender;
    public bool Autosize;
    public bool ShowUnit;
    public bool UseScrollFade;
    private int width;
    private int height;
    private int _Width;
    private int _Height;
    private int ContentSizeWidth => width;
    private int ContentSizeHeight => height;
    private int controlWidth => width;
    private int controlHeight => height;
    private Rectangle ClientRectangle => new Rectangle(0, 0, width, height);
    private int scrollRange;
    private int scrollHeight;
    private int visibleRowsCount;
    private int scrollThumbHeight;
    private int numberOfVisibleRows;
    private int maxDisplayedRowsCount;
    private int _visibleRowCount;
    private int _scrollOffset;
    private int firstDisplayingRow => scrollPosition;
    private double scrollRowFactor = 1.0;
    private int verticalPixelOffset;
    private int maxVerticalPixelOffset;
    private bool _isContentHorisontalScrollbarVisible;
    private Rectangle ScrollH;
    private Rectangle ScrollHThumb;
    private Rectangle ScrollV;
    private Rectangle ScrollVThumb;
    private Rectangle ScrollHButtonLeft;
    private Rectangle headerDisplayRectangle;
    private Rectangle horizontalScrollThumbRect => ScrollHThumb;
    private Rectangle verticalScrollHoverRect => new Rectangle(ScrollV.X - 6, ScrollV.Y, ScrollV.Width + 6, ScrollV.Height);
    private Rectangle highlightRect;
    private double horizontalScrollOffset;
    private double horizontalScrollRatio = 1.0;
    private double cr_subtract;
    private double SHIFT;
    private double num_step_move_h = 1.0;
    private int numoffset;
    private double lastColumnResizeCoeff = 1.0;
    private double minScrollVSize;
    private int _cellSpace = 2;
    private double _dy;
    private int freezedColumnIndex = -1;
    private int lastColumnIndex = -1;
    private TableRow stickyRow;
    private int stickyRowIndex;
    private int rowsLimit;
    private bool useVisibleRowsForRowsLimit;
    private bool noDataMode;
    private bool isEditing;
    private bool suppressAddRows;
    private bool autoWidthRequested;
    private bool isAutoSizeDirty;
    private bool isDisposed;
    private Color backColor;
    private System.Drawing.Font font;
    private Action rowRemoved;
    private TableSelectionType selectionType = TableSelectionType.Click;
    private TableSelectionType ApplyCheckedColorLine => selectionType;
    #endregion

    #region Mouse state
    private Point mouseDownLocation;
    private Point lastMousePosition;
    /// <summary>The pointer position the painting partials read (the mouse handlers keep it as lastMousePosition).</summary>
    private Point lastPointMove => lastMousePosition;
    private double dragOffset;
    private TableMovingType _activeMovement => movingType;
    private bool columnMovingStarted;
    private bool isVerticalScrollDragging;
    private bool isHorizontalScrollDragging;
    private bool horizontalDraggingScroll => isHorizontalScrollDragging;
    private bool isSortingRectHovered;
    private bool isSortingRectPressed;
    private bool isLeftMouseButtonPressed => movingType != TableMovingType.None || isSortingRectPressed;
    private bool IsFocused => !lastMousePosition.IsEmpty;
    private NativeCursors defaultCursor = NativeCursors.Default;
    private string currentToolTip;
    private TableCell toolTipCell;
    #endregion

    #region Paint resources
    private bool DrawSortBitmaps = true;
    private SizeF sortGlyphSize;
    private StringFormat StringFormatLeftCenter;
    private StringFormat StringFormatCenter;
    private StringFormat StringFormatRightCenter;
    public Color GridColor { get; set; } = Color.Gainsboro;
    public Color HeaderGridColor { get; set; } = Color.Gainsboro;
    public Color TextColor { get; set; } = Color.Black;
    public Color HeaderTextColor { get; set; } = Color.Black;
    public Color SelectedForeColor { get; set; } = Color.White;
    public Color SelectedBackColor { get; set; } = Color.SteelBlue;
    private SolidBrush backBrush => new SolidBrush(BackColor);
    private SolidBrush _brush_FillingDefault => new SolidBrush(HeaderBackColor);
    private SolidBrush _brush_FreezeGridActive => new SolidBrush(SelectedBackColor);
    private SolidBrush _brush_Row_Actived => new SolidBrush(SelectedBackColor);
    private SolidBrush _brush_Row_Alternative => new SolidBrush(AlternatingRowBackColor);
    private SolidBrush _brush_Font1 => new SolidBrush(AlternatingRowForeColor);
    private SolidBrush _brush_Font2 => new SolidBrush(TextColor);
    private SolidBrush _brush_Row_Font_Actived => new SolidBrush(SelectedForeColor);
    private SolidBrush _brush_GroupActive => new SolidBrush(ControlPaint(HeaderBackColor, 0.9));
    private SolidBrush _brush_Group => new SolidBrush(HeaderBackColor);
    private SolidBrush fontBrush => new SolidBrush(HeaderTextColor);
    private SolidBrush fontBrush_PlusMinusActive => new SolidBrush(SelectedBackColor);
    private SolidBrush fontBrush_PlusMinus => new SolidBrush(TextColor);
    private SolidBrush groupRowFontBrush => new SolidBrush(TextColor);
    private Color BorderSelectedRowBrush => SelectedBackColor;
    private Pen DrawHeaderBorder => new Pen(HeaderGridColor);
    private Pen _pen_GroupRowBorder => new Pen(GridColor);
    private Pen _pen_SelectedRow => new Pen(SelectedBackColor);
    private SolidBrush brushIndexHover;
    private SolidBrush brushValuesDefault;
    private SolidBrush brushAccentText;
    private SolidBrush brushBackground;
    private SolidBrush brushIndex;
    private Pen penSelection;
    private TableButtonItemStyle btnStyle = new TableButtonItemStyle();
    private TableButtonItemStyle buyBtnStyle = new TableButtonItemStyle();
    private TableButtonItemStyle sellBtnStyle = new TableButtonItemStyle();
    private TableButtonItemStyle warningBtnStyle = new TableButtonItemStyle();
    private TableItemStyle commonItemStyle = new TableItemStyle();
    private TableItemStyle linkItemStyle = new TableItemStyle();
    private TableItemStyle QuickTableStyleDictionary => linkItemStyle;
    private CheckBoxRenderResources RenderCheckBoxResources => new CheckBoxRenderResources(GridColor, BackColor, SelectedBackColor);
    private ScrollAnimationRenderer scrollAnimator => scrollAnimationRenderer;
    private ScrollAnimationRenderer ScrollV_Backcolor => scrollAnimationRenderer;
    private ScrollAnimationRenderer verticalScrollBar => scrollAnimationRenderer;
    public BufferedGraphic BufferedGraphic => bg;
    private BufferedGraphic RenderContext => bg;
    public bool IsDirty { get => bg.IsDirty; set => bg.IsDirty = value; }

    private static Color ControlPaint(Color color, double factor) =>
        Color.FromArgb(color.A, (int)(color.R * factor), (int)(color.G * factor), (int)(color.B * factor));

    private static StringFormat CreateFormat(StringAlignment alignment, StringAlignment lineAlignment, StringTrimming trimming) =>
        new StringFormat { Alignment = alignment, LineAlignment = lineAlignment, Trimming = trimming, FormatFlags = StringFormatFlags.NoWrap };
    #endregion

    #region Routers (hooks a panel sets to take part in painting)
    public Action<Table> AfterTableDrawedRouter;
    public Action<Graphics, TableRow, bool> BackgroundDrawRowBackgroundRouter;
    public Action<Graphics, TableDrawingCellEventArgs> BackgroundDoubleDrawCellRouter;
    public Func<string, string> ShowGroupRowThroughCounter;
    public Func<TableRow, int, bool> IsShownQuickTableEditingControlInFormatRouter;
    public Func<TableRow, int, object> TagNeededByFormatRouter;
    private TableFormatTotalHandler totalTextFormatter => formatTotalHandler;
    #endregion

    /// <summary>Builds columns for the item's definitions; the application argument is not needed here.</summary>
    public void Initialize(TableItem item) => Initialize(item, null);

    private void AttachNativeControl(IRenderingNativeControl control) => LinkNativeControl(control);

    private void InitializeHandlers()
    {
        bg.AfterPaintCall = OnAfterPaint;
    }

    private void OnScrollAnimationStep() => bg.IsDirty = true;

    private void Shutdown(object apply) => EndEdit(apply);

    /// <summary>Keeps the editor window the open-plugin command created, so EndEdit can close it.</summary>
    private void Edit(IPlugin plugin)
    {
        secondaryPlugin = plugin;
        isEditing = plugin != null;
    }

    protected virtual bool IsSwitchingRowsValid(int fromIndex, int toIndex) => CanMoveRow(fromIndex, toIndex);

    private void DrawButton(Graphics gr, TableEditingInfo info, Rectangle rect, bool colorDefaultButton, System.Drawing.Font f, string text, StringFormat sf, Rectangle iconRect) =>
        DrawEditingButton(gr, info, rect, colorDefaultButton, f, text, sf, iconRect);

    /// <summary>Measures the sort carets once, so the header keeps room for them.</summary>
    private void CreateSortBitmaps(Graphics gr)
    {
        sortGlyphSize = gr.MeasureString(IconFont.CaretUp, GlyphsFont ?? Font);
    }

    /// <summary>Fills the corner where the two scroll bars meet.</summary>
    private void DrawBottomLeftPanel(Graphics gr)
    {
        if (isVerticalScrollVisible && _isContentHorisontalScrollbarVisible && !HideScrollBar)
            gr.FillRectangle(backBrush, ScrollV.X, ScrollH.Y, ScrollV.Width + 3, ScrollH.Height + 1);
    }

    #region Columns
    /// <summary>The columns in display order (what the header and rows are drawn from).</summary>
    public void UpdateSortedColumns()
    {
        sortedColumns = _columns.OrderBy(c => c.DisplayIndex).ToList();
        bg.IsDirty = true;
    }

    private static string GetSortString(AdvancedDataGridViewTextBoxColumnSortRule rule) => rule.ToString();

    private List<ColumnBaseInformation> GetColumnsInformation() => GetColumnData();

    /// <summary>The distinct texts of a column, for its filter menu.</summary>
    public Hashtable TextBoxColumn_ValuesNeeded(int columnIndex)
    {
        Hashtable values = new Hashtable();
        if (columnIndex < 0 || columnIndex >= _columns.Count)
            return values;
        lock (rowsLocker)
        {
            foreach (TableRow row in rows)
            {
                if (row is TableGroupRow || row.item == null || columnIndex >= row.cells.Count)
                    continue;
                string text = row.cells[columnIndex].FormattedValue ?? string.Empty;
                if (!values.ContainsKey(text))
                    values[text] = row.cells[columnIndex].Value;
            }
        }
        return values;
    }

    /// <summary>
    /// The column's filter menu changed: its conditions replace (or, with onlyAdd, join) the filter alert's
    /// group for that column; no conditions clear it. The filter alert is on while any group is left.
    /// </summary>
    public void TextBoxColumn_FilterUpdated(int columnIndex, List<ConditionBase> conditions, bool onlyAdd)
    {
        filterAlert.SystemConditions ??= new List<ConditionGroupBase>();
        ConditionGroupBase group = filterAlert.SystemConditions.FirstOrDefault(g =>
            g.Conditions.Count > 0 && g.Conditions.All(c => c is TableAlertCondition tc && tc.ColumnIndex == columnIndex));
        if (conditions == null || conditions.Count == 0)
        {
            if (group != null)
                filterAlert.SystemConditions.Remove(group);
        }
        else
        {
            if (group == null)
            {
                group = new ConditionGroupBase();
                filterAlert.SystemConditions.Add(group);
            }
            else if (!onlyAdd)
                group.Conditions.Clear();
            group.Conditions.AddRange(conditions);
        }
        filterAlert.Enabled = filterAlert.SystemConditions.Count > 0;
        _isFiltered = filterAlert.Enabled;
        UpdateForceUpdateColumns();
        ApplyAlertFilter();
    }
    #endregion

    #region Rows
    /// <summary>Refills every row from its item (visibility by the alerts included).</summary>
    private void AddRows()
    {
        lock (rowsLocker)
        {
            foreach (TableRow row in rows)
                if (row is not TableGroupRow && row.item != null)
                    row.FillRowByItem(row.item);
        }
        ProcessGroupRowsVisibility();
        UpdateVisibleRows();
        bg.IsDirty = true;
    }

    /// <summary>Forgets which rows were on screen; the next paint marks them again.</summary>
    private void CleanRows()
    {
        for (int i = 0; i < rows.Count; i++)
            rows[i].IsDisplayed = false;
        lastVisibleRows.Clear();
    }

    /// <summary>
    /// Runs the filter over every row again from the start: the alerts that hide rows forget their last results and
    /// every row is shown, then each row is checked (a filter turned off or cleared shows its rows again). Then the
    /// rows are laid out.
    /// </summary>
    public void ApplyAlertFilter()
    {
        lock (rowsLocker)
        {
            foreach (AlertBase alert in alerts.alerts)
                if (alert.actions.Any(a => a is HidingRowCustomAction))
                    alert.ClearCache();
            foreach (TableRow row in rows)
            {
                if (row is TableGroupRow || row.item == null || row.SkipAlertFilter)
                    continue;
                row.VisibleBySearching = true;
                row.item.Visible = true;
                row.item.FilterVisibility = true;
                row.FillRowByItem(row.item);
            }
        }
        ProcessGroupRowsVisibility();
        UpdateVisibleRows();
        NeedUpdateInfo = true;
        bg.IsDirty = true;
    }

    /// <summary>Checks the alerts (trigger and colouring ones) against every row's item.</summary>
    private void ApplyAlertTrigger()
    {
        lock (rowsLocker)
        {
            foreach (TableRow row in rows)
                if (row is not TableGroupRow && row.item != null)
                    alerts.CheckAlerts(row.item, this);
        }
        bg.IsDirty = true;
    }

    private string GetGroupValue(TableRow row, bool isIntGroup) => GetGroupRowTextByType(row, isIntGroup);

    /// <summary>The group key of a row: its grouping cell's text, or for an integer column the number itself.</summary>
    private string GetGroupRowTextByType(TableRow row, bool isInterval)
    {
        if (fGroupIndex < 0 || row.cells.Count <= fGroupIndex)
            return null;
        TableCell cell = row.cells[fGroupIndex];
        if (isInterval && cell.Value is int number)
            return number.ToString(UiTranslator.InvInfo);
        return cell.FormattedValue;
    }

    /// <summary>A row's value and text for the RTD snapshot.</summary>
    public (object value, string delay, Type type) GetCellData(TableRow row, int column)
    {
        if (row == null || column < 0 || column >= row.cells.Count)
            return (null, null, null);
        object value = row.cells[column].Value;
        return (value, row.cells[column].FormattedValue, value?.GetType());
    }

    /// <summary>The timer tick: rows fill from their items, alerts tick, sorting is redone when asked.</summary>
    public virtual void OnTickAsync()
    {
        if (SuspendDrawing)
            return;
        bool changed = false;
        lock (rowsLocker)
        {
            foreach (TableRow row in rows)
            {
                if (row is TableGroupRow || row.item == null || !row.IsDirty)
                    continue;
                row.FillRowByItem(row.item);
                row.IsDirty = false;
                changed = true;
            }
        }
        alerts.OnTickAsync();
        if (changed)
            ProcessGroupRowsVisibility();
        if (needResort && AutoSort && SortIndex != -1)
        {
            needResort = false;
            Resort();
        }
        if (changed || NeedUpdateInfo)
        {
            NeedUpdateInfo = false;
            UpdateVisibleRows();
            bg.IsDirty = true;
        }
        tableAction?.Invoke(this);
        tableAction = null;
    }
    #endregion

    #region Selection
    public List<TableItem> SelectedItems
    {
        get
        {
            List<TableItem> items = new List<TableItem>();
            foreach (string id in selectedItemIds.ToArray())
                if (rowsLocker.TryGetValue(id, out TableRow row) && row.item != null)
                    items.Add(row.item);
            return items;
        }
    }

    /// <summary>Selects the row of that item and returns it (null: no such row).</summary>
    public TableRow SelectRow(string itemId)
    {
        if (itemId == null || !rowsLocker.TryGetValue(itemId, out TableRow row))
            return null;
        if (selectedItemIds.Contains(itemId))
            return row;
        if (selectionType == TableSelectionType.OnlyOneSelectedLine)
            selectedItemIds.Clear();
        selectedItemIds.Add(itemId);
        RaiseSelectionChanged();
        bg.IsDirty = true;
        return row;
    }

    /// <summary>Arrow keys move the selection (and scroll to it); page keys, Home and End scroll.</summary>
    public void ProcessKeyDown(NativeKeyEventArgs ev)
    {
        if (ev == null || IsEditing)
            return;
        List<TableRow> shown = rows.Where(r => r.Visible && r.VisibleByGrouping && r.VisibleBySearching && r is not TableGroupRow).ToList();
        switch (ev.Key)
        {
            case NativeKey.Up:
            case NativeKey.Down:
                if (shown.Count == 0 || selectionType == TableSelectionType.None)
                    return;
                int current = selectedItemIds.Count > 0 ? shown.FindIndex(r => r.item?.ItemId == selectedItemIds[selectedItemIds.Count - 1]) : -1;
                int next = ev.Key == NativeKey.Up ? Math.Max(0, current - 1) : Math.Min(shown.Count - 1, current + 1);
                selectedItemIds.Clear();
                selectedItemIds.Add(shown[next].item.ItemId);
                EnsureVisibleRow(shown[next]);
                RaiseSelectionChanged();
                ev.Handled = true;
                break;
            case NativeKey.Delete: // the rows' owner removes the selected items (046's multiple order entry)
                if (DeletePressed == null || selectedItemIds.Count == 0)
                    return;
                DeletePressed();
                ev.Handled = true;
                break;
            case NativeKey.PageUp:
                Scroll(-Math.Max(1, visibleRowsCount));
                ev.Handled = true;
                break;
            case NativeKey.PageDown:
                Scroll(Math.Max(1, visibleRowsCount));
                ev.Handled = true;
                break;
            case NativeKey.Home:
                Scroll(-scrollRange);
                ev.Handled = true;
                break;
            case NativeKey.End:
                Scroll(scrollRange);
                ev.Handled = true;
                break;
        }
        bg.IsDirty = true;
    }
    #endregion

    #region Scrolling
    /// <summary>Counts the rows that can be shown and how many fit one page, then keeps the position in range.</summary>
    private void UpdateVisibleRows()
    {
        scrollRange = GetRowsCount(TableRowType.Visible);
        _visibleRowCount = scrollRange;
        int body = height - ((!IsIncludeTotalInScrollRender && showTotal) ? rowHeight : 0);
        scrollHeight = Math.Max(0, body - (ShowHeaders ? rowHeight : 0));
        visibleRowsCount = rowHeight > 0 ? body / rowHeight - (ShowHeaders ? 1 : 0) : 0;
        if (visibleRowsCount < 0)
            visibleRowsCount = 0;
        maxDisplayedRowsCount = visibleRowsCount;
        isVerticalScrollVisible = scrollRange > visibleRowsCount;
        scrollThumbHeight = scrollRange > 0 ? Math.Max(17, scrollHeight * Math.Min(visibleRowsCount, scrollRange) / scrollRange) : scrollHeight;
        int position = scrollPosition;
        if (CorrectScrollPosition(ref position))
            scrollPosition = position;
    }

    /// <summary>Clamps a first-row position so the last page stays full; true when it differs from the current one.</summary>
    private bool CorrectScrollPosition(ref int position)
    {
        int max = Math.Max(0, scrollRange - visibleRowsCount + ((!IsIncludeTotalInScrollRender && showTotal) ? 1 : 0));
        if (position > max)
            position = max;
        if (position < 0)
            position = 0;
        return position != scrollPosition;
    }

    /// <summary>With sticking on, the row at the new first position is pinned there while rows are added.</summary>
    private void StickScrollPosition(int position)
    {
        int shown = 0;
        for (int i = 0; i < rows.Count; i++)
        {
            if (!rows[i].Visible || !rows[i].VisibleByGrouping || !rows[i].VisibleBySearching)
                continue;
            if (shown == position)
            {
                SetStickyRow(i);
                return;
            }
            shown++;
        }
        SetStickyRow(0);
    }

    public void Scroll(int delta)
    {
        if (delta == 0)
            return;
        int position = scrollPosition + delta;
        if (CorrectScrollPosition(ref position))
        {
            if (UseSticking)
                StickScrollPosition(position);
            scrollPosition = position;
            bg.IsDirty = true;
        }
    }

    /// <summary>Moves the horizontal offset by a pixel delta of the thumb, kept between 0 and the hidden width.</summary>
    private void MoveHorizontalScroll(int delta)
    {
        double step = num_step_move_h > 0 ? delta / num_step_move_h : delta;
        double shift = Math.Max(0, Math.Min(SHIFT + step, Math.Max(0, numoffset)));
        if (shift != SHIFT)
        {
            SHIFT = shift;
            bg.IsDirty = true;
        }
    }
    #endregion

    #region Settings and menus
    private void OpenSettings() => OnSettingsContextMenuClick?.Invoke();

    /// <summary>Asks the host to open the alert creation panel for the symbol, with the menu item's key.</summary>
    private void OpenCreateAlertPanel(string key, Symbol symbol)
    {
        Application.Instance?.SendCommand(new ApplicationCommandOpenPlugin
        {
            Name = QuickTableNativeParams.CreateAlertPluginAlias,
            Parameters = new PluginParameters()
                .Add(QuickTableNativeParams.AlertKey, key)
                .Add(QuickTableNativeParams.AlertSymbol, symbol)
        });
    }

    /// <summary>The search alert back to its start: no conditions, off, every row visible by search.</summary>
    private void DefaultSearchSettings()
    {
        if (searchAlert == null)
            CreateSearchAlert();
        searchAlert.ConditionGroups.Clear();
        searchAlert.Enabled = false;
        foreach (TableRow row in rows)
            row.VisibleBySearching = true;
    }
    #endregion
}
