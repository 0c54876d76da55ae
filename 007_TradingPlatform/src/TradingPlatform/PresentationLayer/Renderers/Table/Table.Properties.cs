/*
 * Holds the Table's state fields and the property accessors over them. Each color is paired with a
 * cached SolidBrush (or Pen), and a setter replaces the brush whenever the color changes. Font and
 * LineSpacing feed UpdateRowHeight, which recomputes rowHeight when AutoRowHeight is on and then
 * repositions elements. Switching SuspendDrawing off resumes the table: it reinstalls the
 * after-paint hook, refreshes visible rows, and pushes a resort and the disposal of deferred items
 * onto the static actionProcessor. Most other properties read and write their backing field
 * directly, with no side effects.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Renderers.ScrollBar;

namespace TradingPlatform.PresentationLayer.Renderers.Table;

public partial class Table : BackgroundRenderer, IDisposable, ICustomizable, IColumnDefinitionProvider
{
    /// <summary>
    /// Backs DeleteCommand and is only written through SetValue.
    /// </summary>
    private System.Windows.Input.ICommand deleteCommand;
    private TradingPlatform.PresentationLayer.Plugins.IPlugin ownerPlugin;
    private readonly ScrollAnimationRenderer scrollAnimationRenderer;
    protected TradingPlatform.PresentationLayer.Plugins.NativeContextMenu HeaderContextMenu;
    public bool NeedUpdateInfo;
    private System.Drawing.Font underlinedFont;
    public System.Drawing.Font GlyphsFont;
    /// <summary>
    /// Default spacing read by UpdateRowHeight through LineSpacing. Writing this public field
    /// directly skips the row-height recalculation that the LineSpacing setter performs.
    /// </summary>
    public TableLineSpacing lineSpacing = TableLineSpacing.Normal;
    private TableColumn _leftFreezedColumn;
    private bool suspendDrawing;
    /// <summary>
    /// nowidth and noheight back Width and Height. Assigning them only stores the number and
    /// triggers no layout work.
    /// </summary>
    private int nowidth;
    private int noheight;
    public bool DisposeItemOnRemove = true;
    private bool stateFlag;
    private bool secondStateFlag;
    private readonly List<string> _actionSets = [];
    public bool DefaultExpandGroupRow;
    public bool AutoSort = true;
    private bool groupStateFlag;
    public bool HideScrollBar;
    public bool UseAlternativeRowColoring;
    public TableAlert filterAlert;
    public SearchAlert searchAlert;
    /// <summary>
    /// Static, so all tables share this one centered, untrimmed format.
    /// </summary>
    public static System.Drawing.StringFormat StringFormatCenterCenter = CreateFormat(StringAlignment.Center, StringAlignment.Center, StringTrimming.None);
    private System.Drawing.Color tableBackColor = System.Drawing.Color.White;
    /// <summary>
    /// Kept in step with tableBackColor by the TableBackColor setter. The same color/brush pairing
    /// holds for the row, alternating row, total, header and group fields below.
    /// </summary>
    private System.Drawing.SolidBrush tableBackColorBrash = new System.Drawing.SolidBrush(System.Drawing.Color.White);
    private System.Drawing.Color rowBackColor = System.Drawing.Color.FromArgb(255, 245, 247, 255);
    private System.Drawing.SolidBrush rowBackColorBrash = new System.Drawing.SolidBrush(System.Drawing.Color.FromArgb(255, 245, 247, 255));
    private System.Drawing.Color alternatingRowBackColor = System.Drawing.Color.White;
    private System.Drawing.SolidBrush alternatingRowBackColorBrush = new System.Drawing.SolidBrush(System.Drawing.Color.White);
    private System.Drawing.Color alternatingRowForeColor = System.Drawing.Color.Black;
    private System.Drawing.SolidBrush alternatingRowForeColorBrush = new System.Drawing.SolidBrush(System.Drawing.Color.Black);
    /// <summary>
    /// CheckCurrentScrollBar passes this width through CorrectScrollPosition and stores the
    /// adjusted value back here.
    /// </summary>
    private int systemScrollbarWidth = 15;
    private int lastShiftValue = 4;
    private int buttonSize = 22;
    private System.Drawing.Color totalBackColor = System.Drawing.Color.White;
    /// <summary>
    /// Unlike its neighbours, this brush has no initializer. It stays null until TotalBackColor is
    /// assigned a non-empty color, so code reading it must allow null.
    /// </summary>
    public System.Drawing.SolidBrush totalBackColorBrush;
    private System.Drawing.Color totalForeColor = System.Drawing.Color.Black;
    public System.Drawing.SolidBrush totalForeColorBrush = new System.Drawing.SolidBrush(System.Drawing.Color.Black);
    private double cachedRatio;
    private bool showTotal;
    public bool ScipDrawingBottomTableLine;
    private TableColumnDefinition[] columnDefinitions;
    private System.Drawing.Brush gridBackBrush = System.Drawing.Brushes.White;
    protected TradingPlatform.PresentationLayer.Plugins.NativeHorizontalAlignment GroupRowTextAlignment = TradingPlatform.PresentationLayer.Plugins.NativeHorizontalAlignment.Left;
    private bool hide;
    private int itemHeigh = 19;
    private int cellDesiredHeight = 15;
    private double cachedOffset;
    /// <summary>
    /// Cell text uses near horizontal alignment, vertical centering and no trimming. The header
    /// format below is the same but ends overflowing text with an ellipsis, and
    /// drawingTextStringFormat aligns text to the far edge.
    /// </summary>
    private readonly System.Drawing.StringFormat drawingStringFormat = CreateFormat(StringAlignment.Near, StringAlignment.Center, StringTrimming.None);
    private readonly System.Drawing.StringFormat columnHeaderStringFormat = CreateFormat(StringAlignment.Near, StringAlignment.Center, StringTrimming.EllipsisCharacter);
    private readonly System.Drawing.StringFormat drawingTextStringFormat = CreateFormat(StringAlignment.Far, StringAlignment.Center, StringTrimming.None);
    private int _lastMousePosition = -1;
    private int _totalHeight = -1;
    public string NoDataMessage;
    public string NoDataComment;
    private bool allowAutoSort = true;
    private bool isInfoLabelVisible;
    public TableHitTestInfo lastMoveTestInfo;
    private System.Drawing.Color headerBackColor = System.Drawing.Color.FromArgb(255, 243, 243, 243);
    private System.Drawing.SolidBrush headerBackColorBrush = new System.Drawing.SolidBrush(System.Drawing.Color.FromArgb(255, 243, 243, 243));
    private System.Drawing.Color gridColor = System.Drawing.Color.FromName("Gainsboro");
    public System.Drawing.Pen gridColorPen = new System.Drawing.Pen(System.Drawing.Color.FromName("Gainsboro"), 1.0f);
    private System.Drawing.Color invertedGridColor;
    private System.Drawing.Pen invertedGridColorPen;
    private System.Drawing.Color groupBackColor = System.Drawing.Color.FromArgb(255, 243, 243, 243);
    private System.Drawing.SolidBrush groupBackColorBrush = new System.Drawing.SolidBrush(System.Drawing.Color.FromArgb(255, 243, 243, 243));
    private System.Drawing.Color groupRowBackground;
    private System.Drawing.SolidBrush groupRowBackgroundBrush;
    private System.Drawing.Pen groupRowPen;
    private System.Drawing.Color tableRegionGroupHeaderdBgColor = System.Drawing.Color.FromArgb(202, 212, 219);
    private System.Drawing.SolidBrush tableRegionGroupHeaderdBgBrush = new System.Drawing.SolidBrush(System.Drawing.Color.FromArgb(202, 212, 219));
    private System.Drawing.Color tableRegionGroupHeaderBgCursorOverColor = System.Drawing.Color.FromArgb(188, 198, 204);
    private System.Drawing.SolidBrush tableRegionGroupHeaderBgCursorOverBrush = new System.Drawing.SolidBrush(System.Drawing.Color.FromArgb(188, 198, 204));
    private System.Drawing.Point tableMouseDown = System.Drawing.Point.Empty;
    private int scrollPosition;
    private System.Drawing.Rectangle scrollRectangle;
    public bool isVerticalScrollVisible;
    private bool hasToShowVerticalScroll;
    private const int ReservedHeight = 29;
    private System.Drawing.Rectangle vertScrollBarRec;
    private System.Drawing.Rectangle _columnHeaderBoundsRectangle;
    private System.Drawing.Rectangle _userFilterButtonRectangle;
    private System.Drawing.Rectangle _rowsArea;
    private System.Drawing.Rectangle extraRectangle;
    public bool DisableScrollFade;
    public bool ShowCreatePanelContextMenu = true;
    public bool AllowShowUnit = true;
    public bool ShowTooltipForCell;
    private System.Drawing.Rectangle resizeRect;
    public TableResizeColumnType resizeColumnType;
    public bool LockFilter;
    public bool LockSorting;
    public TableGridType ShowGrid = TableGridType.All;
    private System.Action pendingAction;
    private int pendingCounter;
    private TableFormatTotalHandler formatTotalHandler;
    private bool cellFlag;
    private TableCell lastCell;
    public bool AllowRowsReordering = true;
    private readonly TradingPlatform.PresentationLayer.Plugins.NativeCursors nativeCursors;
    private string currentCursorName;
    public bool AllowCustomCursor = true;
    private const int MouseOffsetLimit = 5;
    private readonly TradingPlatform.PresentationLayer.Plugins.IClipboardManager clipboardManager;
    private Table.ProcessCursorHandler processCursorHandler;
    private Table.ClickCheckBoxInHeaderHandler clickCheckBoxInHeaderHandler;
    public bool uncheckCheckedLineByClickOnIt;
    public bool IsButtonEditItem;
    public bool ReadOnly;
    private bool editFlag;
    private System.Action<Table> tableAction;
    public System.ComponentModel.CancelEventHandler RightClickHandler;
    public bool UseSticking;
    public long start;
    public int count = int.MaxValue;
    public bool AddToEnd = true;
    private int addedRowsCounter;
    public TableRowAddingBehavior RowAddingBehavior;
    private System.Action afterAddAction;
    private System.Func<TableGroupRow, int, bool>? groupRowPredicate;
    private System.Func<TableGroupRow, int, object>? groupRowValueSelector;
    private bool filterFlag;
    private bool _isFiltered;
    public TableItem AssociatedItem;
    public TableHitTestInfo LastMouseDownInfo;
    private TableRow lastRow;
    private TradingPlatform.PresentationLayer.Plugins.IPlugin secondaryPlugin;
    private int rowCounter;
    private Table.EditItemHandler editItemHandler;
    private Table.ButtonClickedItemHandler buttonClickedItemHandler;
    private System.Action<TableGroupRow, int> groupRowAction;
    private System.Func<TableCell, TableRow, object>? cellValueSelector;
    private Table.QuickTableBeforeScrollingHandler beforeScrollingHandler;
    private bool scrollFlag;
    public bool DefaultGroupRowsVisibility;
    /// <summary>
    /// Static, so every Table instance pushes onto the same processor. SuspendDrawing hands Resort
    /// and deferred disposals to it through Push rather than running them inline.
    /// </summary>
    private static ActionBufferedProcessor actionProcessor;
    private bool highlightFlag;
    private System.Drawing.Color highlightColor;
    private int markerIndex;
    private int markerCount;
    private TableExternalMouseWheelProcessing externalMouseWheelProcessing;
    private TableButtonItemStyle defaultButtonStyle;
    private TableButtonItemStyle hoverButtonStyle;
    private TableButtonItemStyle pressedButtonStyle;
    private TableButtonItemStyle disabledButtonStyle;
    private TableButtonItemStyle selectedButtonStyle;
    private TableItemStyle defaultItemStyle;
    private TableItemStyle selectedItemStyle;
    public int InfoLabelTickCounter = 10;
    private string infoLabel;

    /// <summary>
    /// Unlike most setters in this file, which assign their field directly, this one routes the
    /// write through SetValue with the property name.
    /// </summary>
    [TradingPlatform.BusinessLayer.DataBinding.Bindable("deleteCommand")] public System.Windows.Input.ICommand DeleteCommand
    {
        get => deleteCommand;
        set => SetValue(ref deleteCommand, value, default, nameof(DeleteCommand));
    }

    public TradingPlatform.PresentationLayer.Plugins.IPlugin OwnerPlugin
    {
        get => ownerPlugin;
        set => ownerPlugin = value;
    }

    /// <summary>
    /// CorrectScrollPosition works on a copy of the width passed by ref. Only a true return stores
    /// the new width and sets IsDirty on bg, so a false return leaves both untouched.
    /// </summary>
    public void CheckCurrentScrollBar(Table qt)
    {
        var num = systemScrollbarWidth;
        if (CorrectScrollPosition(ref num))
        {
            systemScrollbarWidth = num;
            bg.IsDirty = true;
        }
    }

    /// <summary>
    /// Installed as bg.AfterPaintCall when drawing resumes, so the scrollbar width is rechecked
    /// after painting.
    /// </summary>
    private void OnAfterPaint()
    {
        CheckCurrentScrollBar(this);
    }

    /// <summary>
    /// A null assignment is ignored, so the font can never be cleared once set. A non-null font
    /// also rebuilds the underlined variant and recomputes the row height.
    /// </summary>
    public System.Drawing.Font Font
    {
        get => font;
        set
        {
            if (value == null)
                return;
            font = value;
            UnderlinedFont = value != null ? new System.Drawing.Font(value, System.Drawing.FontStyle.Underline) : null;
            UpdateRowHeight();
        }
    }

    public System.Drawing.Font UnderlinedFont
    {
        get => underlinedFont;
        private set => underlinedFont = value;
    }

    public TableLineSpacing LineSpacing
    {
        get => lineSpacing;
        set
        {
            lineSpacing = value;
            UpdateRowHeight();
        }
    }

    /// <summary>
    /// With AutoRowHeight on, the row height is the font's line height rounded up plus padding: 5
    /// for Normal, 3 for Compact and 7 for Double. For example, a line height of 13.2 gives 14 + 5
    /// = 19, 17 or 21. Any exception in the try block, such as the font not yet being set, resets
    /// rowHeight to 19. CalcElementsPositions runs in every case, so layout follows the new height.
    /// </summary>
    private void UpdateRowHeight()
    {
        try
        {
            if (AutoRowHeight)
            {
                var num = 5;
                if (LineSpacing == TableLineSpacing.Compact)
                    num = 3;
                else if (LineSpacing == TableLineSpacing.Double)
                    num = 7;
                rowHeight = (int)Math.Ceiling(Font.GetHeight()) + num;
            }
        }
        catch
        {
            rowHeight = 19;
        }

        CalcElementsPositions();
    }

    public TableColumn LeftFreezedColumn
    {
        get => _leftFreezedColumn;
        set => _leftFreezedColumn = value;
    }

    /// <summary>
    /// Setting true only stores the flag. Setting false runs the resume sequence below, and it does
    /// so on every false assignment, even when drawing was not suspended.
    /// </summary>
    public bool SuspendDrawing
    {
        get => suspendDrawing;
        set
        {
            suspendDrawing = value;
            if (!suspendDrawing)
            {
                bg.AfterPaintCall = OnAfterPaint;
                bg.IsDirty = true;
                NeedUpdateInfo = true;
                UpdateVisibleRows();
                // A resort is queued only when a sort column is selected (SortIndex is not -1) and
                // there is at least one row.
                if (SortIndex != -1)
                    if (rows.Count > 0)
                        actionProcessor.Push(Resort);
                // The pending disposables are copied and the list cleared while the lock is held.
                // Dispose itself then runs later through the processor, so no Dispose call happens
                // while the lock is held.
                System.IDisposable[] itid = null;
                lock (itemsToDispose)
                {
                    if (itemsToDispose.Count > 0)
                    {
                        itid = itemsToDispose.ToArray();
                        itemsToDispose.Clear();
                    }
                }

                if (itid != null)
                    actionProcessor.Push(() => DisposeItems(itid));
            }
        }
    }

    /// <summary>
    /// Disposes in array order. An exception from one item stops the loop, so later items are not
    /// disposed, and a null element throws.
    /// </summary>
    public void DisposeItems(System.IDisposable[] itemsToDispose)
    {
        for (var i = 0; i < itemsToDispose.Length; i++)
            itemsToDispose[i].Dispose();
    }

    /// <summary>
    /// Does nothing unless AllowCollapseGroupRows is set. ExpandAll below has no such gate and
    /// always expands every group row.
    /// </summary>
    public void CollapseAll()
    {
        if (AllowCollapseGroupRows)
            foreach (var keyValuePair in groupRows)
                keyValuePair.Value.Collapse();
    }

    public void ExpandAll()
    {
        foreach (var keyValuePair in groupRows)
            keyValuePair.Value.Expand();
    }

    /// <summary>
    /// Plain stored values. Setting them does not resize or redraw the table.
    /// </summary>
    public int Width
    {
        get => nowidth;
        set => nowidth = value;
    }

    public int Height
    {
        get => noheight;
        set => noheight = value;
    }

    public event TableColumnChangedHandler ColumnWidthChanged;

    public event TableColumnChangedHandler ColumnVisibleChanged;

    public event TableColumnChangedHandler ColumnDisplayIndexChanged;

    public event TableCellClickedHandler CellClicked;

    public event System.EventHandler SelectionChanged;

    public event Table.DrawCellHandler DrawCell;

    public event System.EventHandler<TradingPlatform.BusinessLayer.Native.NativeMouseEventArgs> MouseDown;

    public event System.Action OnSettingsContextMenuClick;

    public event System.Action<TradingPlatform.PresentationLayer.Plugins.NativeContextMenu>
        HeaderContextMenuReady;

    /// <summary>
    /// Both branches read the cell at fGroupIndex. With formatted false, the cell's FormattedValue
    /// is returned as is. Otherwise Value is unboxed as an int and formatted, which throws
    /// InvalidCastException when the value is not a boxed int.
    /// </summary>
    private string GetGroupValueText(TableRow row, bool formatted)
    {
        if (!formatted)
            return row.cells[fGroupIndex].FormattedValue;
        return ((int)row.cells[fGroupIndex].Value).ToString(g.qf.낪());
    }

    /// <summary>
    /// Returns the rows list itself, so any change a caller makes to it changes the table's rows
    /// directly.
    /// </summary>
    public System.Collections.Generic.List<TableRow> RowsArray
    {
        get => rows;
    }

    public event Table.FormatGroupValueHandler FormatGroup;

    public event Table.TablePaintRowHandler PaintRow;

    [System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility
         .Hidden)]
    public System.Drawing.Color TableBackColor
    {
        get => tableBackColor;
        set
        {
            tableBackColor = value;
            // Each color set allocates a new brush and replaces the cached one. The same pattern
            // applies to the other color setters in this file.
            tableBackColorBrash = new System.Drawing.SolidBrush(tableBackColor);
        }
    }

    [System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility
         .Hidden)]
    public System.Drawing.Color RowBackColor
    {
        get => rowBackColor;
        set
        {
            rowBackColor = value;
            rowBackColorBrash = new System.Drawing.SolidBrush(rowBackColor);
        }
    }

    [System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility
         .Hidden)]
    public System.Drawing.Color AlternatingRowBackColor
    {
        get => alternatingRowBackColor;
        set
        {
            alternatingRowBackColor = value;
            alternatingRowBackColorBrush = new System.Drawing.SolidBrush(alternatingRowBackColor);
        }
    }

    public System.Drawing.Color AlternatingRowForeColor
    {
        get => alternatingRowForeColor;
        set
        {
            alternatingRowForeColor = value;
            alternatingRowForeColorBrush = new System.Drawing.SolidBrush(alternatingRowForeColor);
        }
    }

    [System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility
         .Hidden)]
    public System.Drawing.Color TotalBackColor
    {
        get => totalBackColor;
        set
        {
            totalBackColor = value;
            // Color.Empty clears the brush to null instead of creating one, so the total row is
            // drawn with no background brush. TotalForeColor below does the same for the text
            // brush.
            if (value == System.Drawing.Color.Empty)
                totalBackColorBrush = null;
            else
                totalBackColorBrush = new System.Drawing.SolidBrush(value);
        }
    }

    [System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility
         .Hidden)]
    public System.Drawing.Color TotalForeColor
    {
        get => totalForeColor;
        set
        {
            totalForeColor = value;
            if (value == System.Drawing.Color.Empty)
                totalForeColorBrush = null;
            else
                totalForeColorBrush = new System.Drawing.SolidBrush(value);
        }
    }

    /// <summary>
    /// ShowTotal and HideTotal are independent flags with separate backing fields. Setting one does
    /// not change the other.
    /// </summary>
    public bool ShowTotal
    {
        get => showTotal;
        set => showTotal = value;
    }

    /// <summary>
    /// Creates the search alert disabled, adds it to the alerts collection, and keeps it in
    /// searchAlert. Calling this again adds another alert and overwrites the field, so the earlier
    /// one stays in the collection.
    /// </summary>
    private AlertBase CreateSearchAlert()
    {
        searchAlert = new SearchAlert(this) { Enabled = false, Name = "SearchAlert", UniqueId = "SearchAlert" };
        alerts.alerts.Add(searchAlert);
        return searchAlert;
    }

    /// <summary>
    /// Only code inside Table can replace the definitions array.
    /// </summary>
    public TableColumnDefinition[] ColumnDefinitions
    {
        get => columnDefinitions;
        private set => columnDefinitions = value;
    }

    public bool HideTotal
    {
        get => hide;
        set => hide = value;
    }

    /// <summary>
    /// Counts rowsLocker rather than rows, so it is not derived from RowsArray.
    /// </summary>
    public int RealRowsCount
    {
        get => rowsLocker.Count;
    }

    /// <summary>
    /// While AutoRowHeight is on, the setter reassigns the current rowHeight and the supplied value
    /// is discarded. Only with AutoRowHeight off does the value take effect.
    /// </summary>
    public int DefaultRowHeight
    {
        get => rowHeight;
        set => rowHeight = AutoRowHeight ? rowHeight : value;
    }

    /// <summary>
    /// Every assignment, even of the same index, calls UpdateForceUpdateColumns. SuspendDrawing
    /// treats -1 as no active sort.
    /// </summary>
    public int SortIndex
    {
        get => sortIndex;
        set
        {
            sortIndex = value;
            UpdateForceUpdateColumns();
        }
    }

    [System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility
         .Hidden)]
    public System.Drawing.Color HeaderBackColor
    {
        get => headerBackColor;
        set
        {
            headerBackColor = value;
            headerBackColorBrush = new System.Drawing.SolidBrush(headerBackColor);
        }
    }
}
