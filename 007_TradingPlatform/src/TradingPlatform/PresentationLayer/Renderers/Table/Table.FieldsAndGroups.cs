/*
 * Holds the table's state fields and the logic that groups, filters and scrolls its rows, all
 * working on one flat `rows` list that mixes data rows with group header rows. Regroup removes the
 * old header rows, sorts the data rows, inserts a new header before each run of equal group text,
 * and swaps `rows` and `groupRows` together while holding the `rowsLocker` lock. It then works out
 * header visibility from the children and reapplies the expanded flags that SaveGroupsState
 * recorded in `groupsState` under each group's text. UpdateForceUpdateColumns rebuilds the list of
 * column indices that must keep updating, from sorting, grouping, alerts, the filter and totals.
 * GetFirstScrolledRow turns the scroll position, counted in visible rows, into an index in `rows`.
 */
#region Imports
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins;
using static TradingPlatform.PresentationLayer.Plugins.Resources;
using TradingPlatform.PresentationLayer.Renderers.ScrollBar;
using HidingRowCustomAction = TradingPlatform.PresentationLayer.Plugins.CustomActions.Table.HidingRowCustomAction;
#endregion


namespace TradingPlatform.PresentationLayer.Renderers.Table
{
    public partial class Table : BackgroundRenderer, IDisposable, ICustomizable, IColumnDefinitionProvider
    {
        private Font sampleSize10 = new Font((string)null, 10);
        public List<IDisposable> itemsToDispose = new List<IDisposable>();
        public bool needResort = true;
        public int sortIndex = -1;
        public bool Asc = true;
        public bool GroupAsc = true;
        private List<TableRow> _items = new List<TableRow>();
        /// <summary>
        /// Each new alert comes from the TableAlert factory. The constructor adds the filter alert
        /// to this collection and sets its search-alert factory.
        /// </summary>
        public AlertBaseCollection alerts = new AlertBaseCollection(() => new TableAlert());
        public bool DrawTableBorder = true;
        private Pen sortingLine = new Pen(Color.FromArgb(0, 86, 108)) { Width = 1 };
        private SolidBrush sortedBackgroundBrush = new SolidBrush(Color.FromArgb(110, 222, 250));
        private SolidBrush groupRowForeColor = new SolidBrush(Color.FromArgb(255, 255, 255));
        private SolidBrush rowsDefaultBackColor = new SolidBrush(Color.FromArgb(19, 30, 40));
        private SolidBrush rowsFooterGroupsDefaultBackColor = new SolidBrush(Color.FromArgb(28, 38, 47));
        private double graphicsScaleFactor = 1;
        /// <summary>
        /// Rebuilt from scratch by UpdateForceUpdateColumns. The first four indices are added
        /// without a duplicate check, so an index can appear twice when, for example, the sort and
        /// group columns are the same.
        /// </summary>
        public List<int> forceUpdateColumns = new List<int>();
        /// <summary>
        /// -1 means unset. UpdateForceUpdateColumns adds these two indices only when they are not
        /// -1.
        /// </summary>
        public int NecessaryColumn1 = -1;
        public int NecessaryColumn2 = -1;
        private readonly List<TableColumn> _columns = new List<TableColumn>();

        /// <summary>
        /// Holds TableColumn.Index values, not positions in `_columns`. Refilled only when
        /// UpdateForceUpdateColumns runs.
        /// </summary>
        private readonly List<int> totalingColumns = new List<int>();
        /// <summary>
        /// Filled with the Index of every non-hidden column in NumericalValue colouring mode.
        /// Unlike the totaling columns, these are not added to forceUpdateColumns.
        /// </summary>
        private readonly List<int> coloredColumns = new List<int>();
        private double scaleFactor = 1.0;
        private int firstVisibleRowIndex = -1;
        private int lastVisibleRowIndex = -1;
        /// <summary>
        /// Maps group text to its expanded flag. Regroup clears only `groupRows`, so these entries
        /// outlive a regroup and are reapplied to the new header rows.
        /// </summary>
        public Dictionary<string, bool> groupsState = new Dictionary<string, bool>();
        public int GroupRowsCount { get { return (groupRows == null)? 0 : groupRows.Count; } }
        /// <summary>
        /// Used here only as the lock object that guards replacing and editing `rows` and
        /// `groupRows`; its own entries are never read in this code.
        /// </summary>
        private Dictionary<string, TableRow> rowsLocker = new Dictionary<string, TableRow>();
        /// <summary>
        /// Keyed by group text. After Regroup each value also sits in `rows` directly before its
        /// child rows.
        /// </summary>
        private Dictionary<string, TableGroupRow> groupRows = new Dictionary<string, TableGroupRow>();
        /// <summary>
        /// One flat display order of data rows and group header rows. Regroup replaces the whole
        /// list instead of editing it in place.
        /// </summary>
        private List<TableRow> rows = new List<TableRow>();
        public bool AutoRowHeight = true;
        public bool AllowCollapseGroupRows = true;
        private TableMovingType movingType = TableMovingType.None;
        private Point startMovingPoint = Point.Empty;
        protected int ActiveColumnIndex = -1;
        protected int ActiveRowIndex = -1;
        protected List<TableColumn> sortedColumns = new List<TableColumn>();
        public bool DrawGroupRowBorder = true;
        public bool AllowFilter = true;
        public bool AllowAlert = true;
        public bool AllowSorting = true;
        public bool AllowColumnsResizing = true;
        public bool AllowColumnsReordering = true;
        public bool AllowCustomColumn = true;
        public bool AllowHeaderContextMenu = true;
        public bool AllowGroupContextMenu = true;
        public bool AllowLockSorting = true;
        public bool AllowAutoSort = true;
        public bool AllowAutoSize = true;
        private bool separatorsInHeader = true;
        public bool AllowSeparatorsInHeader = true;
        private bool allowCopyHeaderToClipboard = true;
        private bool allowCopyGroupsRowsToClipboard = true;
        private int rowHeightByTableSettings = 19;
        private readonly int coloumnSortIndex = 3;
        public bool AllowCopyClipboard = true;
        private TableMonitoringNewColumns tableMonitoringConfiguration = new TableMonitoringNewColumns();
        private TableSelectionType tableSelectionType = TableSelectionType.Click;
        private readonly List<TableColumn> _saveColumns = new List<TableColumn>();
        private bool _enableDoubleClickWithEvent = true;
        public Dictionary<int, TableEditingInfo> GroupRowCellsEditingInfo = new Dictionary<int, TableEditingInfo>();
        private bool isEnabled = true;
        public bool EnableScrollOnMouseWheel = true;

        /// <summary>
        /// Index of grouping column
        /// </summary>
        public int fGroupIndex = -1;

        public bool AllowGrouping = true;

        /// <summary>
        /// Font must be set before GlyphsFont, because the glyph font copies its size. The
        /// selection colours are assigned after OnThemeChanged, so these theme accent values are
        /// the ones in effect when construction ends.
        /// </summary>
        public Table(INativeWindow window) : base(window, BufferedGraphicRequiredThreadType.LowPriority)
        {
            selectedItemIds = new List<string>();
            DisposeItemOnRemove = true;
            clipboardManager = window.ClipboardManager;
            this.AttachNativeControl(NativeControl);
            scrollAnimationRenderer = new ScrollAnimationRenderer(OnScrollAnimationStep);
            ShowGrid = TableGridType.Horizontal;
            // The three formats differ only in horizontal alignment (Near, Center, Far). All of
            // them are vertically centred, keep text on one line and trim it with an ellipsis.
            StringFormatLeftCenter = new StringFormat { LineAlignment = StringAlignment.Center, Alignment = StringAlignment.Near, FormatFlags = StringFormatFlags.NoWrap, Trimming = StringTrimming.EllipsisCharacter };
            StringFormatCenter = new StringFormat { LineAlignment = StringAlignment.Center, Alignment = StringAlignment.Center, FormatFlags = StringFormatFlags.NoWrap, Trimming = StringTrimming.EllipsisCharacter };
            StringFormatRightCenter = new StringFormat { LineAlignment = StringAlignment.Center, Alignment = StringAlignment.Far, FormatFlags = StringFormatFlags.NoWrap, Trimming = StringTrimming.EllipsisCharacter };
            Font = Resources.Fonts.TableDefault;
            GlyphsFont = new Font(Resources.Fonts.IconsFont9.FontFamily, Font.Size);
            HeaderContextMenu = new NativeContextMenu(Array.Empty<NativeMenuItem>()) { MenuType = ContextMenuType.Text };
            OnThemeChanged();
            SelectedForeColor = Application.Instance.Themes.SelectedTheme.AccentTextColor;
            SelectedBackColor = Application.Instance.Themes.SelectedTheme.AccentColor;
            InitializeFilterAlert();
            this.InitializeHandlers();
            alerts.CreateNewSearchAlert = CreateSearchAlert;
        }

        /// <summary>
        /// The filter alert starts disabled. Adding it to `alerts` puts it in the same collection
        /// that ApplyAlertFilter and UpdateForceUpdateColumns walk.
        /// </summary>
        private void InitializeFilterAlert()
        {
            filterAlert = CreateFilterAlert();
            alerts.alerts.Add(filterAlert);
        }

        /// <summary>
        /// Replaces any earlier search conditions with a single SearchCondition for `key`, enables
        /// the search alert and refilters rows. `searchAlert` must already exist.
        /// </summary>
        public void Search(string key)
        {
            searchAlert.SetConditionsPlain(new List<ConditionBase> { new SearchCondition(key) }, false);
            searchAlert.Enabled = true;
            ApplyAlertFilter();
        }

        /// <summary>
        /// Every row in `rows`, header rows included, is made visible by searching before the alert
        /// is turned off. This keeps rows hidden by the last search from staying hidden once the
        /// filter is reapplied.
        /// </summary>
        public void EndSearch()
        {
            searchAlert.ConditionGroups.Clear();
            foreach (TableRow row in rows)
                row.VisibleBySearching = true;
            searchAlert.Enabled = false;
            ApplyAlertFilter();
        }

        /// <summary>
        /// The filter alert is marked as the filter alert and given a row-hiding action bound to
        /// it, so its matches act on row visibility.
        /// </summary>
        private TableAlert CreateFilterAlert()
        {
            TableAlert alert = new TableAlert { FilterAlert = true, Enabled = false, Name = "FilterAlert", UniqueId = "FilterAlert" };
            HidingRowCustomAction action = new HidingRowCustomAction(alert);
            alert.AddAction(action);
            return alert;
        }

        public virtual Color BackColor
        {
            get { return backColor; }
            set { backColor = value; }
        }

        /// <summary>
        /// Make regrouping of rows after groups setup
        /// </summary>
        public void Regroup()
        {
            // The empty catch abandons a failed regroup without reporting it. The finally block
            // still marks the buffer dirty, so the table repaints in either case.
            try
            {
                lock (rowsLocker)
                {
                    // The old header rows are taken out first, so only data rows are sorted and
                    // grouped below.
                    foreach (KeyValuePair<string, TableGroupRow> group in groupRows)
                        rows.Remove(group.Value);
                    groupRows.Clear();
                }

                // With grouping on, every data row starts hidden by grouping. Rows show again only
                // through the header visibility and expand state applied at the end.
                bool showAll = fGroupIndex == -1;
                for (int j = 0; j < rows.Count; j++)
                {
                    rows[j].VisibleByGrouping = showAll;
                }

                //if grouping disabled - we have nothing to do more - just resort table!
                if (fGroupIndex == -1)
                {
                    Resort();
                    return;
                }

                // Runs when the grouping column is not visible, before any row's group text is
                // read.
                if (!columns[fGroupIndex].visible)
                    FillNewVisibleColumn(fGroupIndex, true);

                // The loop below opens a new header whenever a row's group text differs from the
                // previous row's. It therefore relies on this sort keeping rows with equal text
                // next to each other.
                List<TableRow> toSort = new List<TableRow>(rows.ToArray());
                toSort.Sort(new TableRowComparer(this));

                List<TableRow> result = new List<TableRow>();
                Dictionary<string, TableGroupRow> newGroupRows = new Dictionary<string, TableGroupRow>();
                string currentGroup = null;

                // Group text is built in interval form only when the grouping column is of the Int
                // comparing type.
                bool groupRowColumnIsInterval = ColumnDefinitions[fGroupIndex].ColumnType == TableComparingType.Int;

                for (int j = 0; j < toSort.Count; j++)
                {
                    //regroup rows
                    TableRow row = toSort[j];
                    string group = this.GetGroupRowTextByType(row, groupRowColumnIsInterval);

                    // A null group text becomes the empty string, because Dictionary rejects null
                    // keys. All such rows then share one group.
                    if (group == null)
                        group = "";

                    // Example: sorted texts "A", "A", "B" give result [header A, row1, row2,
                    // header B, row3], with two entries in newGroupRows.
                    if (currentGroup != group)
                    {
                        currentGroup = group;
                        TableGroupRow newRow = new TableGroupRow(this) { GroupValue = currentGroup };
                        newGroupRows[currentGroup] = newRow;
                        result.Add(newRow);
                    }

                    newGroupRows[currentGroup].ChildRows.Add(row);
                    result.Add(row);
                }
                // Both references are swapped inside one lock, so code that takes the same lock
                // never sees new rows paired with old groups.
                lock (rowsLocker)
                {
                    rows = result;
                    groupRows = newGroupRows;
                }
                // Header visibility is set from the children first, and then the saved expanded
                // flags are applied to the new headers.
                ProcessGroupRowsVisibility();
                SetGroupsState();
            }
            catch { }
            finally { BufferedGraphic.IsDirty = true; }
        }

        /// <summary>
        /// Records each current group's Expanded flag under its group text. Entries for groups that
        /// no longer exist are never removed here.
        /// </summary>
        public void SaveGroupsState()
        {
            if (groupRows != null && groupRows.Count > 0)
            {
                lock (rowsLocker)
                    foreach (KeyValuePair<string, TableGroupRow> row in groupRows) //save row state
                        groupsState[row.Value.GroupValue] = row.Value.Expanded;
            }
        }

        /// <summary>
        /// A group with a saved entry is expanded or collapsed to match it. A group without one is
        /// expanded only when DefaultGroupRowsVisibility is set. With no saved state at all, every
        /// group is expanded only when DefaultExpandGroupRow is set; otherwise groups keep the
        /// state they were created with.
        /// </summary>
        protected void SetGroupsState()
        {
            if (groupRows != null && groupRows.Count > 0)
            {
                if (groupsState != null && groupsState.Count > 0)
                {
                    foreach (KeyValuePair<string, TableGroupRow> row in groupRows)
                    {
                        if (groupsState.ContainsKey(row.Value.GroupValue))
                        {
                            if (!row.Value.Expanded && groupsState[row.Value.GroupValue])
                                row.Value.Expand();
                            else if (row.Value.Expanded && !groupsState[row.Value.GroupValue])
                                row.Value.Collapse();
                        }
                        else if (DefaultGroupRowsVisibility)//add new row, make expanded by default 
                        {
                            row.Value.Expand();
                        }
                    }
                }
                else if (DefaultExpandGroupRow)//all rows expanded by default
                {
                    ExpandAll();
                }
            }
        }
        /// <summary>
        /// Runs once for the Table type: it builds the shared centred format and starts the single
        /// action processor used by every table.
        /// </summary>
        static Table()
        {
            StringFormatCenterCenter = new StringFormat { Alignment = StringAlignment.Center, LineAlignment = StringAlignment.Center };
            actionProcessor = new ActionBufferedProcessor();
            actionProcessor.Start();
        }

        #region Methods
        /// <summary>
        /// A header row is visible exactly when at least one child row's Visible is true. For
        /// example, a group whose three children are all filtered out gets a hidden header.
        /// </summary>
        public void ProcessGroupRowsVisibility()
        {
            if (fGroupIndex == -1)
                return;

            // Reentrancy guard. A nested call made while this loop runs returns at once, and the
            // finally block clears the flag even after an exception.
            if (groupStateFlag)
                return;

            groupStateFlag = true;
            try
            {

                bool isChanged = false;
                foreach (KeyValuePair<string, TableGroupRow> row in groupRows)
                {
                    bool visible = false;
                    for (int j = 0; j < row.Value.ChildRows.Count; j++)
                    {
                        if (row.Value.ChildRows[j].Visible)
                        {
                            visible = true;
                            break;
                        }
                    }
                    // Only records whether any header changed, so the buffer is marked dirty once
                    // and only when something changed.
                    if (!isChanged)
                        isChanged = row.Value.Visible != visible;

                    row.Value.Visible = visible;
                }
                if (isChanged)
                    BufferedGraphic.IsDirty = true;
            }
            catch { }
            finally
            {
                groupStateFlag = false;
            }
        }

        /// <summary>
        /// Colours the columns
        /// </summary>
        public void ColorColumns()
        {
            for (int i = 0; i < _columns.Count; i++)
            {
                if (columns[i].visible)
                {
                    for (int j = 0; j < rows.Count; j++)
                    {
                        if (!(rows[j] is TableGroupRow) && rows[j].cells[i].Value is double)
                        {
                            rows[j].ColorCells(i, (double)rows[j].cells[i].Value, 0, true);
                        }
                    }
                }

            }
        }

        /// <summary>
        /// Force all conditions in necessary columns
        /// </summary>
        public void UpdateForceUpdateColumns()
        {
            // Order of additions: necessary columns, sort column, group column, then columns named
            // by alert conditions, by filter conditions and by totals. Indices from conditions are
            // checked against the column count and for duplicates.
            forceUpdateColumns.Clear();

            if (NecessaryColumn1 != -1)
                forceUpdateColumns.Add(NecessaryColumn1);
            if (NecessaryColumn2 != -1)
                forceUpdateColumns.Add(NecessaryColumn2);
            if (SortIndex != -1)
                forceUpdateColumns.Add(SortIndex);
            if (fGroupIndex != -1)
                forceUpdateColumns.Add(fGroupIndex);


            //force update columns for enabled alerts
            for (int i = 0; i < alerts.Count; i++)
            {
                // Only enabled alerts count. Each TableAlertCondition adds both its ColumnIndex
                // and its Column2Index, skipping a Column2Index of -1.
                if (alerts[i].Enabled)
                {
                    for (int j = 0; j < alerts[i].ConditionGroups.Count; j++)
                    {
                        for (int k = 0; k < alerts[i].ConditionGroups[j].Conditions.Count; k++)
                        {
                            if (alerts[i].ConditionGroups[j].Conditions[k] is TableAlertCondition)
                            {
                                int columnIndex = ((TableAlertCondition)alerts[i].ConditionGroups[j].Conditions[k]).ColumnIndex;
                                if (!forceUpdateColumns.Contains(columnIndex) && columnIndex < _columns.Count)
                                    forceUpdateColumns.Add(columnIndex);
                                columnIndex = ((TableAlertCondition)alerts[i].ConditionGroups[j].Conditions[k]).Column2Index;
                                if (columnIndex != -1 && !forceUpdateColumns.Contains(columnIndex) && columnIndex < _columns.Count) //-1 - not selected
                                    forceUpdateColumns.Add(columnIndex);
                            }
                        }
                    }
                }
            }

            //force update columns for filtering
            if (filterAlert != null && filterAlert.SystemConditions != null && filterAlert.SystemConditions.Count > 0)
            {
                for (int i = 0; i < filterAlert.SystemConditions.Count; i++)
                {
                    for (int j = 0; j < filterAlert.SystemConditions[i].Conditions.Count; j++)
                    {
                        if (filterAlert.SystemConditions[i].Conditions[j] is TableAlertCondition)
                        {
                            int columnIndex = ((TableAlertCondition)filterAlert.SystemConditions[i].Conditions[j]).ColumnIndex;
                            if (!forceUpdateColumns.Contains(columnIndex) && columnIndex < _columns.Count)
                                forceUpdateColumns.Add(columnIndex);
                            columnIndex = ((TableAlertCondition)filterAlert.SystemConditions[i].Conditions[j]).Column2Index;
                            if (columnIndex != -1 && !forceUpdateColumns.Contains(columnIndex) && columnIndex < _columns.Count)
                                forceUpdateColumns.Add(columnIndex);
                        }
                    }
                }
            }



            //add totaling columns
            totalingColumns.Clear();
            // Totals need the table-level switch plus each column's own showTotal flag. Hidden
            // columns are excluded even when their flag is set.
            if (showTotal)
            {
                for (int i = 0; i < _columns.Count; i++)
                {
                    if (columns[i].showTotal && !columns[i].Hidden)
                        totalingColumns.Add(columns[i].Index);
                }

                for (int i = 0; i < totalingColumns.Count; i++)
                {
                    if (!forceUpdateColumns.Contains(totalingColumns[i]))
                        forceUpdateColumns.Add(totalingColumns[i]);
                }
            }

            //add coloring columns
            coloredColumns.Clear();
            for (int i = 0; i < _columns.Count; i++)
            {
                if (!columns[i].Hidden)
                {
                    if (_columns[i].colouringMode == ColouringModes.NumericalValue)
                    {
                        coloredColumns.Add(columns[i].Index);
                    }
                }
            }
        }

        /// <summary>
        /// Gets number of first visible row
        /// </summary>
        /// <returns></returns>
        public int GetFirstScrolledRow()
        {
            // `result` counts the visible rows passed so far, and `row` is the index returned.
            // Both start at 0, so a scroll position past the last visible row, or an exception,
            // returns 0.
            int result = 0;
            int row = 0;
            try
            {
                for (int n = 0; n < rows.Count; n++)
                {
                    TableRow current = rows[n];
                    // A row counts only if it is visible by grouping, by filter and by searching.
                    // Example: with visibility [yes, no, yes, yes] and scrollPosition 2, the
                    // visible rows at indices 0, 2 and 3 get counts 0, 1 and 2, so index 3 is
                    // returned.
                    if (current.VisibleByGrouping && current.Visible && current.VisibleBySearching)
                    {
                        if (result == scrollPosition)
                        {
                            row = n;
                            break;
                        }
                        result++;
                    }
                }
            }
            catch { }
            return row;
        }
        #endregion
    }
}
