/*
 * Shows futures forward curves for one or more futures roots as a chart and as a table of values
 * for each expiration, refreshed by the periodic async timer. User actions (toolbar combo boxes,
 * tab clicks, context menus, table edits, chart point drags) mostly change ForwardCurveSettings or
 * set needFullUpdate. The next OnAsyncTimer tick then calls forwardCurveData.Tick, then
 * UpdateTableData, which fills the rows for the selected root and calls UpdateChartData to build
 * or refresh the series for every root. Historical closes for up to three dates load on a
 * background task started by ReloadHistory, which cancels the previous load. The Settings property
 * saves and restores roots, custom expirations and view options.
 */
namespace ForwardCurvePanel
{
    using global::ForwardCurvePanel.AdditionalScreens;
    using global::ForwardCurvePanel.BusinessObjects;
    using global::ForwardCurvePanel.Presentation;
    using System;
    using System.Collections.Generic;
    using System.Drawing;
    using System.Linq;
    using System.Threading;
    using System.Threading.Tasks;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Utils;
    using TradingPlatform.PresentationLayer.Plugins;
    using TradingPlatform.PresentationLayer.Plugins.Renderers.Chart.ForwardCurve;
    using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
    using TradingPlatform.PresentationLayer.Renderers.Chart;
    using TradingPlatform.PresentationLayer.Renderers.Table;
    using TradingPlatform.PresentationLayer.Renderers.Toolbar;
    using Symbol = TradingPlatform.BusinessLayer.Symbol;

    /// <summary>
    /// Plug-in panel with futures forward curves
    /// </summary>
    public sealed partial class ForwardCurvePanel : TablePlugin
    {
        /// <summary>
        /// Group keys for the table rows. Table_FormatGroup maps these exact strings to the
        /// localized titles that Localize fills in, so renaming one without updating the switch
        /// leaves that group with an empty title.
        /// </summary>
        private const string TABLE_GENERAL_GROUP = "1. General";
        private const string TABLE_PREMIUM_GROUP = "2. Premium/Discount";
        private const string TABLE_BASIS_GROUP = "3. Basis";
        private const string TABLE_HISTORICALDATA_GROUP = "4. Historical data";

        /// <summary>
        /// The first three table columns hold the index, label and group, so expiration number i is
        /// shown in column i + 3. Several methods below write the literal 3 instead of this
        /// constant, so the two must stay in step.
        /// </summary>
        private const int TECHNICAL_COLUMNS_COUNT = 3;
        private const int INDEX_COLUMN_INDEX = 0;
        private const int LABEL_COLUMN_INDEX = 1;
        private const int GROUP_COLUMN_INDEX = 2;

        /// <summary>
        /// Same value as the default parameter of ReinitializeGridStructure and the fallback that
        /// method uses when the factor is NaN or default.
        /// </summary>
        private const double HKOEF_SPLITTER_DEFAULT = 1.0d;
        /// <summary>
        /// OnLayoutUpdated places the tabs toolbar at the top of the same grid row as the table and
        /// gives the table a top margin of 18, so the tabs sit above the table's first row.
        /// </summary>
        private const int TABS_TOOLBAR_HEIGHT_PX = 19;

        /// <summary>
        /// Glyph shown on the historical curves button; OnAsyncTimer blinks it while a history load
        /// is running and keeps it steady otherwise.
        /// </summary>
        private const string DOT_GLYPH_CODE = "\ue966";

        /// <summary>
        /// Localized group titles, assigned in Localize and returned by Table_FormatGroup.
        /// </summary>
        private string generalGroupLocalized;
        private string premiumGroupLocalized;
        private string basisGroupLocalized;
        private string historicalGroupLocalized;

        /// <summary>
        /// Backing field for ProcessingText; it keeps the text even before the toolbar label
        /// exists.
        /// </summary>
        private string processingText;

        /// <summary>
        /// The root whose expirations fill the table; null puts the table into no-data mode and
        /// clears the chart.
        /// </summary>
        private ForwardCurveRootItem selectedRootItem;
        private ForwardCurvePanelViewType panelViewType;

        /// <summary>
        /// Holds curve type, input data, contract limit and history dates. The same instance is
        /// handed to the historical curves screen as its PARAMETER.
        /// </summary>
        private ForwardCurvePanelSettings ForwardCurveSettings { get; set; } = new ForwardCurvePanelSettings();

        /// <summary>
        /// Owns the list of roots that every series list and the Settings index refer to; it is
        /// never replaced, only changed through AddRoot and RemoveRoot.
        /// </summary>
        private readonly ForwardCurveData forwardCurveData = new ForwardCurveData();

        private INativeControl horizontalSplitter;

        /// <summary>
        /// These three lists run parallel to forwardCurveData.Roots: entry i belongs to root i, and
        /// historicalSeries[i] holds the three series for history dates 1 to 3. They are only
        /// replaced together, at the end of a full rebuild in UpdateChartData.
        /// </summary>
        private List<ForwardCurveEvnorixChartXYSeries> rootPriceSeries = new List<ForwardCurveEvnorixChartXYSeries>();
        private List<ForwardCurveEvnorixChartXYSeries> rootFairPriceSeries = new List<ForwardCurveEvnorixChartXYSeries>();
        private List<List<ForwardCurveEvnorixChartXYSeries>> historicalSeries = new List<List<ForwardCurveEvnorixChartXYSeries>>();

        private ForwardCurveChart forwardCurveChart;
        private GroupPanelTabsRenderer tabsToolBarRenderer;

        private ToolBarRenderer toolBarRenderer;
        private ToolBarRendererButtonItem addCurveButton;
        private ToolbarRendererComboBoxItem curveTypeComboBox;
        private ToolbarRendererComboBoxItem inputDataComboBox;
        private ToolBarRendererButtonItem historicalCurvesButton;
        private ToolbarRendererComboBoxItem panelViewTypeComboBox;

        private ToolBarRendererLabelItem processingTextToolbarItem;

        /// <summary>
        /// Each row's item is a ForwardCurveTableItem whose BufferValue holds the row label at
        /// index 1 and the value for expiration i at index i + 3.
        /// </summary>
        private TableRow tablePriceRow;
        private TableRow tableExpDateRow;
        private TableRow tableSpotPriceRow;
        private TableRow tableDaysToExpireRow;

        private TableRow tableTRow;
        private TableRow tableFairRow;
        private TableRow tableThetaRow;

        private TableRow tablePremRow;
        private TableRow tablePremPercentRow;
        private TableRow tablePremPercentPARow;

        private TableRow tableBasisRow;
        private TableRow tableBasisPercentRow;
        private TableRow tableBasisPercentPARow;

        /// <summary>
        /// The history price and basis rows are shown or hidden together for each history date,
        /// according to its enabled flag.
        /// </summary>
        private TableRow tableHistory1PriceRow;
        private TableRow tableHistory2PriceRow;
        private TableRow tableHistory3PriceRow;

        private TableRow tableHistoryBasisPercentPA1PriceRow;
        private TableRow tableHistoryBasisPercentPA2PriceRow;
        private TableRow tableHistoryBasisPercentPA3PriceRow;

        private NativeMenuItem addCustomForwardMenuItem;
        private NativeMenuItem removeCustomForwardMenuItem;

        /// <summary>
        /// Flipped on every timer tick to blink the historical curves glyph while history is
        /// loading.
        /// </summary>
        private bool invertTick;
        /// <summary>
        /// Set when the autosize decision had to wait because the table had no width yet; the next
        /// update tries again.
        /// </summary>
        private bool needCheckAutosize;
        /// <summary>
        /// Guard that stops UpdateTableData from running inside itself; a nested call returns at
        /// once and is not queued.
        /// </summary>
        private bool updatingTable;

        /// <summary>
        /// X-axis series from the last full chart build; while it is null, UpdateChartData always
        /// does a full rebuild.
        /// </summary>
        private ForwardCurveEvnorixChartXYSeries timeSeries;

        /// <summary>
        /// Request for a full table and chart rebuild. Many handlers set it, and only OnAsyncTimer
        /// reads and clears it.
        /// </summary>
        private bool needFullUpdate;

        /// <summary>
        /// Non-null while a history load started by ReloadHistory is running; ReloadHistoryAsync
        /// clears it in its finally block.
        /// </summary>
        private Task loadingHistoryTask;
        /// <summary>
        /// Source for the most recent history load; ReloadHistory cancels it before starting a new
        /// one.
        /// </summary>
        private CancellationTokenSource cancellationTokenSource;

        /// <summary>
        /// Plug-in constructor
        /// </summary>
        public ForwardCurvePanel()
            : base()
        {
        }

        /// <summary>
        /// Returns panel info
        /// </summary>
        /// <returns>plugin info</returns>
        public static PluginInfo GetInfo()
        {
            // Registration data for the plugin host: name, localized title, short name, sort order
            // and window options, plus a custom property allowing manual creation.
            return new PluginInfo
            {
                Name = "ForwardCurvePanel",
                Title = loc.key("Forward Curve"),
                Group = PluginGroup.Panel,
                ShortName = "FwC",
                SortIndex = 20,
                WindowParameters = new NativeWindowParameters(NativeWindowParameters.Panel)
                {
                    AllowDrop = true,
                    BrowserUsageType = BrowserUsageType.Deferred
                },
                CustomProperties = new Dictionary<string, object>()
                {
                    { "ALLOW_MANUAL_CREATION", true }
                }
            };
        }

        /// <summary>
        /// Default panel size
        /// </summary>
        public override Size DefaultSize => new Size(this.UnitSize.Width * 3, this.UnitSize.Height * 2);

        /// <summary>
        /// Gets and sets text of the toolbar label
        /// </summary>
        public string ProcessingText
        {
            // Returns the stored text, which may have been set before the toolbar label was
            // created.
            get => this.processingText;
            set
            {
                // The text is always stored; it is only pushed to the label and the toolbar
                // redrawn when the label exists.
                this.processingText = value;
                if (this.processingTextToolbarItem != null)
                {
                    this.processingTextToolbarItem.Text = value;
                    this.toolBarRenderer?.BGisDirty();
                }
            }
        }

        /// <summary>
        /// Gets and sets selected root item
        /// </summary>
        private ForwardCurveRootItem SelectedRootItem
        {
            // Returns the root whose data fills the table, or null when none is selected.
            get => this.selectedRootItem;
            set
            {
                // True only when the selection changes between a root and none. Switching from one
                // root to another skips the layout pass, because which parts are visible does not
                // depend on which root is chosen.
                bool needUpdateLayout = this.selectedRootItem == null && value != null || this.selectedRootItem != null && value == null;
                this.selectedRootItem = value;
                if (this.tabsToolBarRenderer != null)
                {
                    // Marks as selected only the tab whose Tag is the new root; with null, no tab
                    // stays selected.
                    foreach (var item in this.tabsToolBarRenderer.Items)
                    {
                        if (item is ToolBarRendererGroupPanelItem groupPanelItem)
                        {
                            groupPanelItem.Selected = groupPanelItem.Tag == this.selectedRootItem;
                        }
                    }

                    // Historical curves can only be opened while a root is selected.
                    this.historicalCurvesButton.Enabled = this.SelectedRootItem != null;
                    this.tabsToolBarRenderer.BGisDirty();
                }

                // Every assignment, even of the same root, schedules a full rebuild for the next
                // timer tick.
                this.needFullUpdate = true;
                if (needUpdateLayout)
                {
                    this.UpdateLayout();
                }
            }
        }

        /// <summary>
        /// Gets and sets panel view type
        /// </summary>
        internal ForwardCurvePanelViewType PanelViewType
        {
            // Returns the current arrangement of chart and table.
            get => this.panelViewType;
            private set
            {
                // The new view type takes effect through UpdateLayout, since OnLayoutUpdated reads
                // PanelViewType to place and show the chart and table; data is not refreshed here.
                this.panelViewType = value;
                this.UpdateLayout();
            }
        }

        /// <summary>
        /// Top toolbar
        /// </summary>
        protected override ToolBarRenderer TopToolBar => this.toolBarRenderer;

        /// <summary>
        /// Table items
        /// </summary>
        protected override TableItem AssociatedTableItem => new ForwardCurveTableItem(0);

        /// <summary>
        /// Method to do work when 'Number of contracts' setting value is changed
        /// </summary>
        private void ForwardCurveSettings_OnLimitExpDatesAmountChanged()
        {
            // Hands the change to forwardCurveData.OnConnectionStateChanged, the same call
            // Populate makes at start-up.
            this.forwardCurveData?.OnConnectionStateChanged();
        }

        /// <summary>
        /// Updates current table plugin data
        /// </summary>
        /// <param name="full">full update of the table</param>
        private void UpdateTableData(bool full)
        {
            // A call made while a fill is already running is dropped; the next timer tick fills
            // the table again anyway.
            if (this.updatingTable)
            {
                return;
            }

            // Any exception is logged, and the finally block clears the guard, so one failure
            // cannot block all later updates.
            try
            {
                this.updatingTable = true;

                // Reads the property once so the whole fill uses the same root even if the
                // selection changes meanwhile.
                var selectedRoot = this.SelectedRootItem;

                // With no selection, every column is hidden, no-data mode shows the message set in
                // Localize, and the chart gets null series. The method returns before touching any
                // row or the chart data.
                if (selectedRoot == null)
                {
                    for (int column = 0; column < this.table.columns.Count; column++)
                    {
                        this.table.columns[column].Hidden = true;
                    }

                    this.table.NoDataMode = true;
                    this.table.BGIsDirty();
                    this.forwardCurveChart.UpdateSeries(null, null, null, null, null);
                    return;
                }
                else
                {
                    this.table.NoDataMode = false;
                }

                // Column c (from 3 on) is shown only when c - 2 is at most the number of
                // expirations. Example: with 4 expirations, columns 3 to 6 are shown, and column 7
                // is hidden because 7 - 2 = 5 > 4.
                var expDatesAmount = selectedRoot.ExpDates.Count;
                for (int column = 3; column < this.table.columns.Count; column++)
                {
                    this.table.columns[column].Hidden = column - 2 > expDatesAmount;
                }

                // Of the technical columns only the label column is shown, and its header is
                // blank.
                this.table.columns[0].Hidden = true;
                this.table.columns[1].Hidden = false;
                this.table.columns[2].Hidden = true;
                this.table.columns[1].HeaderText = string.Empty;

                (this.tableHistory1PriceRow.item as ForwardCurveTableItem).BufferValue[1] = GenerateHistoricalRowLabel(loc._("Price"), ForwardCurveSettings.HistoryDate1);
                (this.tableHistory2PriceRow.item as ForwardCurveTableItem).BufferValue[1] = GenerateHistoricalRowLabel(loc._("Price"), ForwardCurveSettings.HistoryDate2);
                (this.tableHistory3PriceRow.item as ForwardCurveTableItem).BufferValue[1] = GenerateHistoricalRowLabel(loc._("Price"), ForwardCurveSettings.HistoryDate3);

                (this.tableHistoryBasisPercentPA1PriceRow.item as ForwardCurveTableItem).BufferValue[1] = GenerateHistoricalRowLabel(loc._("Basis, %(PA)"), ForwardCurveSettings.HistoryDate1);
                (this.tableHistoryBasisPercentPA2PriceRow.item as ForwardCurveTableItem).BufferValue[1] = GenerateHistoricalRowLabel(loc._("Basis, %(PA)"), ForwardCurveSettings.HistoryDate2);
                (this.tableHistoryBasisPercentPA3PriceRow.item as ForwardCurveTableItem).BufferValue[1] = GenerateHistoricalRowLabel(loc._("Basis, %(PA)"), ForwardCurveSettings.HistoryDate3);

                // Expiration i fills column i + 3: the header is the expiration name, and custom
                // expirations get the theme accent color at alpha 50 so they stand out. In the
                // rows below, a cell is left blank when its value is NaN or the expiration has no
                // symbol.
                for (int dateIndex = 0; dateIndex < selectedRoot.ExpDates.Count; dateIndex++)
                {
                    var item = selectedRoot.ExpDates[dateIndex];
                    this.table.columns[dateIndex + 3].HeaderText = item.Name;
                    this.table.columns[dateIndex + 3].BackColor = item.ItemType == ForwardCurveExpDateItemType.Custom ? Color.FromArgb(50, Application.Instance.Themes.SelectedTheme.AccentColor) : Color.Empty;

                    (this.tablePriceRow.item as ForwardCurveTableItem).BufferValue[dateIndex + 3] = double.IsNaN(item.Price) || item.Symbol == null ? string.Empty : item.Symbol.FormatPrice(item.Price);
                    (this.tableExpDateRow.item as ForwardCurveTableItem).BufferValue[dateIndex + 3] = item.ExpDate == DateTime.MinValue || item.Symbol == null ? string.Empty : Core.Instance.TimeUtils.GetFormatedDate(item.ExpDate);
                    
                    // The spot price only needs a spot symbol; unlike the other rows, it is shown
                    // even when the expiration has no symbol of its own.
                    var spotPriceStr = string.Empty;
                    if (item.SpotSymbol != null)
                    {
                        spotPriceStr = item.SpotSymbol.FormatPrice(item.SpotSymbol.Last);
                    }
                    (this.tableSpotPriceRow.item as ForwardCurveTableItem).BufferValue[dateIndex + 3] = spotPriceStr;

                    (this.tableDaysToExpireRow.item as ForwardCurveTableItem).BufferValue[dateIndex + 3] = item.DaysToExpire >= 0 && item.Symbol != null ? item.DaysToExpire.ToString() : string.Empty;
                    (this.tableTRow.item as ForwardCurveTableItem).BufferValue[dateIndex + 3] = !double.IsNaN(item.t) && item.Symbol != null ? item.t.ToString("N4") : string.Empty;
                    (this.tableFairRow.item as ForwardCurveTableItem).BufferValue[dateIndex + 3] = double.IsNaN(item.FairPrice) || item.Symbol == null ? string.Empty : item.Symbol.FormatPrice(item.FairPrice);
                    (this.tableThetaRow.item as ForwardCurveTableItem).BufferValue[dateIndex + 3] = !double.IsNaN(item.Theta) && item.Symbol != null ? item.Theta.ToString("N4") : string.Empty;

                    (this.tablePremRow.item as ForwardCurveTableItem).BufferValue[dateIndex + 3] = double.IsNaN(item.Premium) || item.Symbol == null ? string.Empty : item.Symbol.FormatPrice(item.Premium);
                    (this.tablePremPercentRow.item as ForwardCurveTableItem).BufferValue[dateIndex + 3] = !double.IsNaN(item.PremiumPercent) && item.Symbol != null ? item.PremiumPercent.ToString("N2") + "%" : string.Empty;
                    (this.tablePremPercentPARow.item as ForwardCurveTableItem).BufferValue[dateIndex + 3] = !double.IsNaN(item.PremiumPercentPA) && item.Symbol != null ? item.PremiumPercentPA.ToString("N2") + "%" : string.Empty;

                    (this.tableBasisRow.item as ForwardCurveTableItem).BufferValue[dateIndex + 3] = double.IsNaN(item.Basis) || item.Symbol == null ? string.Empty : item.Symbol.FormatPrice(item.Basis);
                    (this.tableBasisPercentRow.item as ForwardCurveTableItem).BufferValue[dateIndex + 3] = !double.IsNaN(item.BasisPercent) && item.Symbol != null ? item.BasisPercent.ToString("N2") + "%" : string.Empty;
                    (this.tableBasisPercentPARow.item as ForwardCurveTableItem).BufferValue[dateIndex + 3] = !double.IsNaN(item.BasisPercentPA) && item.Symbol != null ? item.BasisPercentPA.ToString("N2") + "%" : string.Empty;

                    (this.tableHistory1PriceRow.item as ForwardCurveTableItem).BufferValue[dateIndex + 3] = double.IsNaN(item.HistoryValue1) || item.Symbol == null ? string.Empty : item.Symbol.FormatPrice(item.HistoryValue1);
                    (this.tableHistory2PriceRow.item as ForwardCurveTableItem).BufferValue[dateIndex + 3] = double.IsNaN(item.HistoryValue2) || item.Symbol == null ? string.Empty : item.Symbol.FormatPrice(item.HistoryValue2);
                    (this.tableHistory3PriceRow.item as ForwardCurveTableItem).BufferValue[dateIndex + 3] = double.IsNaN(item.HistoryValue3) || item.Symbol == null ? string.Empty : item.Symbol.FormatPrice(item.HistoryValue3);

                    (this.tableHistoryBasisPercentPA1PriceRow.item as ForwardCurveTableItem).BufferValue[dateIndex + 3] = double.IsNaN(item.HistoryBasisPercentPA1) || item.Symbol == null ? string.Empty : item.Symbol.FormatPrice(item.HistoryBasisPercentPA1) + "%";
                    (this.tableHistoryBasisPercentPA2PriceRow.item as ForwardCurveTableItem).BufferValue[dateIndex + 3] = double.IsNaN(item.HistoryBasisPercentPA2) || item.Symbol == null ? string.Empty : item.Symbol.FormatPrice(item.HistoryBasisPercentPA2) + "%";
                    (this.tableHistoryBasisPercentPA3PriceRow.item as ForwardCurveTableItem).BufferValue[dateIndex + 3] = double.IsNaN(item.HistoryBasisPercentPA3) || item.Symbol == null ? string.Empty : item.Symbol.FormatPrice(item.HistoryBasisPercentPA3) + "%";
                }

                // The buffers written above reach the table only through this call, so every
                // BufferValue write must come before it.
                this.table.UpdateAllItems(true);

                // Each history date shows or hides its price row and its basis row together.
                this.tableHistory1PriceRow.Visible = this.tableHistoryBasisPercentPA1PriceRow.Visible = ForwardCurveSettings.HistoryDate1Enabled;
                this.tableHistory2PriceRow.Visible = this.tableHistoryBasisPercentPA2PriceRow.Visible = ForwardCurveSettings.HistoryDate2Enabled;
                this.tableHistory3PriceRow.Visible = this.tableHistoryBasisPercentPA3PriceRow.Visible = ForwardCurveSettings.HistoryDate3Enabled;

                // If the row at index 16 is a group row, it is shown only while at least one
                // history date is enabled; the check on Count keeps this from failing on a shorter
                // table.
                if (this.table.RowsArray.Count > 16 && this.table.RowsArray[16] is TableGroupRow tableGroupRow)
                {
                    tableGroupRow.Visible = ForwardCurveSettings.HistoryDate1Enabled || ForwardCurveSettings.HistoryDate2Enabled || ForwardCurveSettings.HistoryDate3Enabled;
                }

                // Regrouping, expanding and rebuilding the header menu run only on a full update,
                // since the column set and headers change only then.
                if (full)
                {
                    this.table.Regroup();
                    this.table.ExpandAll();
                    this.table.UpdateHeaderContextMenu();
                }

                // Autosize is decided on a full update, or when an earlier decision was postponed.
                if (full || this.needCheckAutosize)
                {
                    // A width of zero means the table has not been laid out yet, so the decision
                    // waits for a later tick.
                    if (this.table.Layout.Width == 0.0d)
                    {
                        this.needCheckAutosize = true;
                    }
                    else
                    {
                        // Autosize is turned on when the average width per visible column is over
                        // 80. Example: width 800 with 8 visible columns gives 100, so it is on;
                        // with 12 columns it gives about 66.7, so it is off.
                        this.table.Autosize = (this.table.Layout.Width / this.table.columns.Count(c => c.Visible && !c.Hidden)) > 80;
                        this.needCheckAutosize = false;
                    }
                }

                // The chart is refreshed after the table on every call, with the same full flag.
                this.UpdateChartData(full);

                if (full)
                {
                    // Which cells can be edited depends on which expirations are custom, and that
                    // only changes with a full update.
                    this.ProcessEditingInfo();
                }
            }
            catch (Exception e)
            {
                Core.Instance.Loggers.Log(e);
            }
            finally
            {
                this.updatingTable = false;
            }
        }

        /// <summary>
        /// Updates chart series
        /// </summary>
        public void UpdateChartData(bool fullUpdate = false)
        {
            // Any exception is logged; a failure during a full build leaves the previous series in
            // the fields, because they are only replaced at the end.
            try
            {
                // A full rebuild runs when asked for, and also the first time, because the
                // incremental path needs series that already exist.
                if (fullUpdate || this.timeSeries == null)
                {
                    // Collects the distinct expiration times of all roots and sorts them, so every
                    // root shares one ordered set of x positions.
                    List<long> datesTicks = new List<long>();
                    for (int rootIndex = 0; rootIndex < this.forwardCurveData.Roots.Count; rootIndex++)
                    {
                        var root = this.forwardCurveData.Roots[rootIndex];
                        for (int expDateIndex = 0; expDateIndex < root.ExpDates.Count; expDateIndex++)
                        {
                            if (!datesTicks.Contains(root.ExpDates[expDateIndex].ExpDate.Ticks))
                            {
                                datesTicks.Add(root.ExpDates[expDateIndex].ExpDate.Ticks);
                            }
                        }
                    }
                    datesTicks.Sort();

                    // X values are indexes into datesTicks, not times. Example: root A with March
                    // and June and root B with June and September give datesTicks [Mar, Jun, Sep];
                    // A's points sit at x 0 and 1, B's at 1 and 2.
                    ForwardCurveEvnorixChartXYSeries localTimeSeries = new ForwardCurveEvnorixChartXYSeries(datesTicks);

                    // The axis series gets a point at every index from -1 to datesTicks.Count, one
                    // slot of padding on each side. Example: three dates give x = -1, 0, 1, 2, 3.
                    for (int dt = 0; dt < datesTicks.Count; dt++)
                    {
                        localTimeSeries.data.Add(new EvnorixXYSeriesData(dt, 0));
                    }
                    localTimeSeries.data.Add(new EvnorixXYSeriesData(datesTicks.Count, 0));
                    localTimeSeries.data.Insert(0, new EvnorixXYSeriesData(-1, 0));

                    // Builds into local lists and assigns the fields only after every root is
                    // done, so readers of the fields never see a half-built set.
                    var localRootPriceSeries = new List<ForwardCurveEvnorixChartXYSeries>();
                    var localRootFairPriceSeries = new List<ForwardCurveEvnorixChartXYSeries>();
                    var localHistoricalSeries = new List<List<ForwardCurveEvnorixChartXYSeries>>();

                    for (int rootIndex = 0; rootIndex < this.forwardCurveData.Roots.Count; rootIndex++)
                    {
                        var rootItem = this.forwardCurveData.Roots[rootIndex];

                        // The Tag lets the chart's remove, settings and context-menu events find
                        // the root from the series; the fair and history series have no Tag.
                        var rootSerie = new ForwardCurveEvnorixChartXYSeries(datesTicks)
                        {
                            Tag = rootItem,
                            text = rootItem.FullName
                        };

                        var rootFairSerie = new ForwardCurveEvnorixChartXYSeries(datesTicks);
                        var rootHistory1Serie = new ForwardCurveEvnorixChartXYSeries(datesTicks);
                        var rootHistory2Serie = new ForwardCurveEvnorixChartXYSeries(datesTicks);
                        var rootHistory3Serie = new ForwardCurveEvnorixChartXYSeries(datesTicks);

                        for (int expDateIndex = 0; expDateIndex < rootItem.ExpDates.Count; expDateIndex++)
                        {
                            var expDate = rootItem.ExpDates[expDateIndex];
                            var index = datesTicks.IndexOf(expDate.ExpDate.Ticks);
                            // CalcPrices picks price or basis values and applies the spread mode;
                            // an invalid result, where the spread partner lies past the last
                            // expiration, adds no point to any of the five series.
                            var prices = this.CalcPrices(rootItem, expDate, expDateIndex);

                            if (prices.valid)
                            {
                                double y = prices.y;
                                double fairPrice = prices.fairPrice;

                                // An expiration without a symbol still gets its x slot, but with
                                // NaN values and empty labels.
                                if (expDate.Symbol == null)
                                {
                                    y = fairPrice = double.NaN;
                                }

                                // Only custom expirations can be dragged on the chart. The Tag is
                                // what OnPointModified and the context menu use to find the
                                // expiration.
                                rootSerie.data.Add(new EvnorixXYSeriesModifyableData(index, y)
                                {
                                    AllowModifying = expDate.ItemType == ForwardCurveExpDateItemType.Custom,
                                    Tag = expDate,
                                    xStr = expDate.Name,
                                    yStr = expDate.Symbol == null ? string.Empty : expDate.Symbol.FormatPrice(y)
                                });
                                rootFairSerie.data.Add(new EvnorixXYSeriesModifyableData(index, fairPrice)
                                {
                                    yStr = expDate.Symbol == null ? string.Empty : expDate.Symbol.FormatPrice(fairPrice)
                                });
                                rootHistory1Serie.data.Add(new EvnorixXYSeriesModifyableData(index, prices.history1)
                                {
                                    yStr = expDate.Symbol == null ? string.Empty : expDate.Symbol.FormatPrice(prices.history1)
                                });
                                rootHistory2Serie.data.Add(new EvnorixXYSeriesModifyableData(index, prices.history2)
                                {
                                    yStr = expDate.Symbol == null ? string.Empty : expDate.Symbol.FormatPrice(prices.history2)
                                });
                                rootHistory3Serie.data.Add(new EvnorixXYSeriesModifyableData(index, prices.history3)
                                {
                                    yStr = expDate.Symbol == null ? string.Empty : expDate.Symbol.FormatPrice(prices.history3)
                                });
                            }
                        }

                        // All five series are added for every root, even empty ones, so the index
                        // of each list stays equal to the root's index in Roots.
                        localRootPriceSeries.Add(rootSerie);
                        localRootFairPriceSeries.Add(rootFairSerie);
                        var historicalSerie = new List<ForwardCurveEvnorixChartXYSeries>() { rootHistory1Serie, rootHistory2Serie, rootHistory3Serie };
                        localHistoricalSeries.Add(historicalSerie);
                    }

                    this.timeSeries = localTimeSeries;
                    this.rootPriceSeries = localRootPriceSeries;
                    this.rootFairPriceSeries = localRootFairPriceSeries;
                    this.historicalSeries = localHistoricalSeries;
                }
                else
                {
                    // Incremental path: values are written into the points built by the last full
                    // rebuild. Points are looked up by expDateIndex, so any change to the set or
                    // order of expirations has to go through a full update.
                    for (int rootIndex = 0; rootIndex < this.forwardCurveData.Roots.Count; rootIndex++)
                    {
                        var rootItem = this.forwardCurveData.Roots[rootIndex];
                        // Roots that are not in a valid state keep their last values.
                        if (rootItem.IsValidState)
                        {
                            for (int expDateIndex = 0; expDateIndex < rootItem.ExpDates.Count; expDateIndex++)
                            {
                                var expDate = rootItem.ExpDates[expDateIndex];
                                
                                if (expDate.Symbol != null)
                                {
                                    var prices = this.CalcPrices(rootItem, expDate, expDateIndex);

                                    if (prices.valid)
                                    {
                                        // A point the user is dragging keeps its y until the drag
                                        // ends; fair and history values are still updated.
                                        if (!(this.rootPriceSeries[rootIndex].data[expDateIndex] as EvnorixXYSeriesModifyableData).IsModifyingNow)
                                        {
                                            this.rootPriceSeries[rootIndex].data[expDateIndex].y = prices.y;
                                            this.rootPriceSeries[rootIndex].data[expDateIndex].yStr = expDate.Symbol?.FormatPrice(prices.y);
                                        }
                                        this.rootFairPriceSeries[rootIndex].data[expDateIndex].y = prices.fairPrice;
                                        this.rootFairPriceSeries[rootIndex].data[expDateIndex].yStr = expDate.Symbol?.FormatPrice(prices.fairPrice);

                                        this.historicalSeries[rootIndex][0].data[expDateIndex].y = prices.history1;
                                        this.historicalSeries[rootIndex][0].data[expDateIndex].yStr = expDate.Symbol?.FormatPrice(prices.history1);

                                        this.historicalSeries[rootIndex][1].data[expDateIndex].y = prices.history2;
                                        this.historicalSeries[rootIndex][1].data[expDateIndex].yStr = expDate.Symbol?.FormatPrice(prices.history2);

                                        this.historicalSeries[rootIndex][2].data[expDateIndex].y = prices.history3;
                                        this.historicalSeries[rootIndex][2].data[expDateIndex].yStr = expDate.Symbol?.FormatPrice(prices.history3);
                                    }
                                }
                            }
                        }
                    }
                }

                // The y-axis format uses the highest precision found among the contracts' variable
                // ticks at their last price, and never less than 1.
                int maxPrecision = 1;
                foreach (var root in this.forwardCurveData.Roots)
                {
                    foreach (var expDate in root.ExpDates)
                    {
                        if (expDate.Symbol != null && !double.IsNaN(expDate.Symbol.Last))
                        {
                            VariableTick variableTick = expDate.Symbol.FindVariableTick(expDate.Symbol.Last);
                            if (variableTick != null)
                            {
                                maxPrecision = Math.Max(maxPrecision, variableTick.Precision ?? 0);
                            }
                        }
                    }
                }

                // In term-structure mode the values are percentages. The escaped % in this .NET
                // custom format is a literal sign, so values are not multiplied by 100.
                if (ForwardCurveSettings.CurveType == ForwardCurvePanelCurveType.TermStructure)
                {
                    this.forwardCurveChart.YCustomFormat = "0.00\\%";
                }
                else
                {
                    this.forwardCurveChart.YCustomFormat = FormatStringGenerator.GetFormatWithPrecision(maxPrecision, "");
                }

                // Points can be dragged only in FuturesContracts mode, the same mode in which the
                // context menu offers its edit items.
                this.forwardCurveChart.ReadOnly = ForwardCurveSettings.InputData != ForwardCurvePanelInputData.FuturesContracts;

                // One flag per root, in Roots order, matching the series lists passed next to it.
                var showFairPriceList = new List<bool>();
                foreach (var rootItem in this.forwardCurveData.Roots)
                {
                    showFairPriceList.Add(rootItem.ShowFairPrice);
                }

                // The legend labels show the three history dates whether or not each date is
                // enabled.
                this.forwardCurveChart.History1Label = Core.Instance.TimeUtils.GetFormatedDate(ForwardCurveSettings.HistoryDate1);
                this.forwardCurveChart.History2Label = Core.Instance.TimeUtils.GetFormatedDate(ForwardCurveSettings.HistoryDate2);
                this.forwardCurveChart.History3Label = Core.Instance.TimeUtils.GetFormatedDate(ForwardCurveSettings.HistoryDate3);

                this.forwardCurveChart.UpdateSeries(this.timeSeries, this.rootPriceSeries, this.rootFairPriceSeries, this.historicalSeries, showFairPriceList);

                if (fullUpdate)
                {
                    // Scales are reset only after a full rebuild, so a normal tick does not undo
                    // the user's zoom or scroll.
                    this.forwardCurveChart.ResetScales();
                }
            }
            catch (Exception e)
            {
                Core.Instance.Loggers.Log(e);
            }
        }

        /// <summary>
        /// Populate (init) plugin
        /// </summary>
        /// <param name="args">Plugin params</param>
        public override void Populate(PluginParameters args = null)
        {
            // After base setup, the data is initialized as after a connection change, a full
            // rebuild is scheduled, and history loading starts for all roots.
            base.Populate(args);
            this.forwardCurveData.OnConnectionStateChanged();
            this.needFullUpdate = true;
            this.ReloadHistory();
        }

        /// <summary>
        /// Method to do work if Layout is updated
        /// </summary>
        protected override void OnLayoutUpdated()
        {
            // The base layout runs first, then the toolbar, splitter, tabs, table and chart are
            // placed; exceptions are logged.
            base.OnLayoutUpdated();

            try
            {
                // The top toolbar takes 30 pixels only while ShowToolBar is set.
                int topToolBarHeight = this.ShowToolBar ? 30 : 0;

                // With no roots at all, the chart fills the panel whatever the view type, and the
                // table, tabs and splitter are hidden.
                var noRootItems = this.forwardCurveData.Roots.Count == 0;

                if (this.toolBarRenderer != null)
                {
                    this.toolBarRenderer.Layout.Margin = new NativeThickness(3, this.NonClientMargin.Top, 3, 0);
                    this.toolBarRenderer.Layout.VerticalAlignment = NativeVerticalAlignment.Top;
                    this.toolBarRenderer.Layout.Height = topToolBarHeight;
                }

                if (this.horizontalSplitter != null)
                {
                    // The splitter is needed only when the chart and the table share the panel.
                    this.horizontalSplitter.Layout.Visible = this.PanelViewType == ForwardCurvePanelViewType.ChartAndTable && !noRootItems;
                }

                if (this.table != null && this.tabsToolBarRenderer != null)
                {
                    // The top margin of 18 leaves room for the tabs toolbar, which is placed at
                    // the top of the same grid row as the table.
                    NativeThickness thickness = new NativeThickness(3d, 18d, 3d, 3d);
                    this.table.Layout.Margin = thickness;
                    this.tabsToolBarRenderer.Layout.Margin = new NativeThickness(3d, 0, 3d, 0);
                    this.tabsToolBarRenderer.Layout.VerticalAlignment = NativeVerticalAlignment.Top;
                    this.tabsToolBarRenderer.Layout.Height = TABS_TOOLBAR_HEIGHT_PX;

                    if ((this.PanelViewType == ForwardCurvePanelViewType.ChartAndTable || this.PanelViewType == ForwardCurvePanelViewType.Table) &&
                        !noRootItems)
                    {
                        this.table.Layout.Visible = true;
                        this.tabsToolBarRenderer.Visible = true;

                        // In ChartAndTable mode the chart takes grid row 1 and the table and tabs
                        // take row 3. In Table mode the table and tabs span rows 1 to 3.
                        if (this.panelViewType == ForwardCurvePanelViewType.ChartAndTable)
                        {
                            this.table.Layout.RowSpan = 1;
                            this.table.Layout.Row = 3;
                            this.tabsToolBarRenderer.Layout.RowSpan = 1;
                            this.tabsToolBarRenderer.Layout.Row = 3;
                        }
                        else
                        {
                            this.table.Layout.RowSpan = 3;
                            this.table.Layout.Row = 1;
                            this.tabsToolBarRenderer.Layout.RowSpan = 3;
                            this.tabsToolBarRenderer.Layout.Row = 1;
                        }
                    }
                    else
                    {
                        this.table.Layout.Visible = false;
                        this.tabsToolBarRenderer.Visible = false;
                    }
                }

                if (this.forwardCurveChart != null)
                {
                    // The bottom margin is 3 when there are no roots and -1 otherwise.
                    this.forwardCurveChart.Layout.Margin = new NativeThickness(3.0d, 0.0d, 3.0d, noRootItems ? 3.0d : -1.0d);
                    // The chart is shown in the ChartAndTable and Chart modes, and also when there
                    // are no roots, so the panel is never left empty.
                    if ((this.PanelViewType == ForwardCurvePanelViewType.ChartAndTable || this.PanelViewType == ForwardCurvePanelViewType.Chart) || noRootItems)
                    {
                        this.forwardCurveChart.Layout.Visible = true;
                        if (this.panelViewType == ForwardCurvePanelViewType.ChartAndTable && !noRootItems)
                        {
                            this.forwardCurveChart.Layout.RowSpan = 1;
                            this.forwardCurveChart.Layout.Row = 1;
                        }
                        else
                        {
                            // The chart spans rows 1 to 3 when it is alone, including the no-roots
                            // case in ChartAndTable mode.
                            this.forwardCurveChart.Layout.RowSpan = 3;
                            this.forwardCurveChart.Layout.Row = 1;
                        }
                    }
                    else
                    {
                        this.forwardCurveChart.Layout.Visible = false;
                    }
                }
            }
            catch (Exception e)
            {
                Core.Instance.Loggers.Log(e);
            }
        }

        /// <summary>
        /// Periodic function call for any asynchronous calculations
        /// </summary>
        public override void OnAsyncTimer()
        {
            try
            {
                // The data is advanced first, using the contract limit, so the table and chart
                // below show this tick's values.
                this.forwardCurveData?.Tick(ForwardCurveSettings.LimitExpDatesAmount);

                // The flag is read and cleared before the update, so a request made during the
                // update is kept for the next tick.
                bool full = this.needFullUpdate;
                this.needFullUpdate = false;
                this.UpdateTableData(full);

                // New brushes are made every tick from the current theme colors, so a theme change
                // shows up without extra handling.
                this.invertTick = !this.invertTick;
                var successBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.SuccessColor);
                var warningBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.WarningColor);

                // While history loads, the glyph appears on every other tick in the warning color;
                // otherwise it stays on in the success color.
                if (this.loadingHistoryTask != null)
                {
                    this.historicalCurvesButton.Glyph = this.invertTick ? null : DOT_GLYPH_CODE;
                    this.historicalCurvesButton.FontBrushActive = warningBrush;
                }
                else
                {
                    this.historicalCurvesButton.Glyph = DOT_GLYPH_CODE;
                    this.historicalCurvesButton.FontBrushActive = successBrush;
                }

                // The button shows as active when at least one history date is enabled.
                this.historicalCurvesButton.Active = ForwardCurveSettings.HistoryDate1Enabled || ForwardCurveSettings.HistoryDate2Enabled || ForwardCurveSettings.HistoryDate3Enabled;

                // Only the first root that is reloading is reported, with its progress percentage;
                // the label is cleared once none is reloading.
                var reloadingRootItem = this.forwardCurveData?.Roots.FirstOrDefault(r => r.IsReloading == true);
                if (reloadingRootItem != null)
                {
                    this.ProcessingText = $"Loading contracts for {reloadingRootItem.FullName} - {reloadingRootItem.ReloadingPercent}% ...";
                }
                else
                {
                    this.ProcessingText = string.Empty;
                }

                this.toolBarRenderer.BGisDirty();
            }
            catch (Exception e)
            {
                Core.Instance.Loggers.Log(e);
            }
        }

        /// <summary>
        /// Method to do work when theme is changed
        /// </summary>
        public override void OnThemeChanged()
        {
            base.OnThemeChanged();
            if (this.table != null)
            {
                // Only the index column's background follows the theme here; the expiration
                // columns get their colors in UpdateTableData.
                this.table.columns[0].BackColor = Application.Instance.Themes.SelectedTheme.PrimaryBackColor;
            }
        }

        /// <summary>
        /// Method to perform actions before closing plugin
        /// </summary>
        public override void Dispose()
        {
            // The running history load is only told to cancel, not awaited, before the chart and
            // data are disposed.
            this.toolBarRenderer?.Dispose();
            this.cancellationTokenSource?.Cancel();
            this.forwardCurveChart?.Dispose();
            this.forwardCurveData?.Dispose();

            base.Dispose();
        }

        /// <summary>
        /// Assigns localized text for controls and variables
        /// </summary>
        public override void Localize()
        {
            // Group titles are stored for Table_FormatGroup, and button captions are upper-cased.
            this.generalGroupLocalized = loc._("General");
            this.premiumGroupLocalized = loc._("Premium/Discount");
            this.basisGroupLocalized = loc._("Basis");
            this.historicalGroupLocalized = loc._("Historical data");

            this.addCurveButton.Text = loc._("Add curve").ToUpper();
            this.historicalCurvesButton.Text = loc._("Historical curves").ToUpper();

            this.table.NoDataMessage = loc._("No selected symbols to display curves");

            (this.tablePriceRow.item as ForwardCurveTableItem).BufferValue[LABEL_COLUMN_INDEX] = loc._("Price");
            (this.tableExpDateRow.item as ForwardCurveTableItem).BufferValue[LABEL_COLUMN_INDEX] = loc._("Expiration date");
            (this.tableSpotPriceRow.item as ForwardCurveTableItem).BufferValue[LABEL_COLUMN_INDEX] = loc._("Spot price");
            (this.tableDaysToExpireRow.item as ForwardCurveTableItem).BufferValue[LABEL_COLUMN_INDEX] = loc._("Days to expire");

            (this.tableTRow.item as ForwardCurveTableItem).BufferValue[LABEL_COLUMN_INDEX] = loc._("t");
            (this.tableFairRow.item as ForwardCurveTableItem).BufferValue[LABEL_COLUMN_INDEX] = loc._("Fair price");
            (this.tableThetaRow.item as ForwardCurveTableItem).BufferValue[LABEL_COLUMN_INDEX] = loc._("Theta");

            (this.tablePremRow.item as ForwardCurveTableItem).BufferValue[LABEL_COLUMN_INDEX] = loc._("Prem/Disc");
            (this.tablePremPercentRow.item as ForwardCurveTableItem).BufferValue[LABEL_COLUMN_INDEX] = loc._("Prem/Disc, %");
            (this.tablePremPercentPARow.item as ForwardCurveTableItem).BufferValue[LABEL_COLUMN_INDEX] = loc._("Prem/Disc, %(PA)");

            (this.tableBasisRow.item as ForwardCurveTableItem).BufferValue[LABEL_COLUMN_INDEX] = loc._("Basis");
            (this.tableBasisPercentRow.item as ForwardCurveTableItem).BufferValue[LABEL_COLUMN_INDEX] = loc._("Basis, %");
            (this.tableBasisPercentPARow.item as ForwardCurveTableItem).BufferValue[LABEL_COLUMN_INDEX] = loc._("Basis, %(PA)");
        }

        private void CurveTypeComboBox_ValueChanged()
        {
            // Combo values are stored as ints, so they are cast back to the enum; a full rebuild
            // follows because every point changes.
            this.ForwardCurveSettings.CurveType = (ForwardCurvePanelCurveType)(int)this.curveTypeComboBox.SelectedItem.Value;
            this.needFullUpdate = true;
        }

        /// <summary>
        /// Opens the futures lookup; the chosen root arrives in ProcessSymbolsLookupSelection.
        /// </summary>
        private void AddCurveButton_OnMouseClick(ToolBarRendererBaseItem obj)
        {
            this.ShowSymbolLookup();
        }

        private void PanelViewTypeComboBox_ValueChanged()
        {
            // Only the layout changes; the data is not rebuilt.
            this.PanelViewType = (ForwardCurvePanelViewType)(int)this.panelViewTypeComboBox.SelectedItem.Value;
        }

        private void InputDataComboBox_ValueChanged()
        {
            // The input data mode changes how CalcPrices derives every point, so a full rebuild is
            // scheduled.
            this.ForwardCurveSettings.InputData = (ForwardCurvePanelInputData)(int)this.inputDataComboBox.SelectedItem.Value;
            this.needFullUpdate = true;
        }

        private void HistoricalCurvesButton_OnMouseClick(ToolBarRendererBaseItem obj)
        {
            // Opens the historical curves screen at 355 by 55 pixels from the window's top-left
            // corner, with the panel's own settings object as its PARAMETER.
            this.Window.InvokeAsync(() =>
            {
                Rectangle rect = this.Window.Bounds;
                Point position = new Point(rect.Left + 355, rect.Top + 55);

                PluginParameters parameters = new PluginParameters()
                                              .Add("WINDOW_POSITION_TYPE", NativeWindowDefaultPositionType.NearCursor)
                                              .Add("POSITION", position)
                                              .Add("PARAMETER", ForwardCurveSettings);

                Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
                {
                    Name = "HistoricalCurvesScreen",
                    Parameters = parameters
                });
                return true;
            });
        }

        /// <summary>
        /// The getter saves every root and its custom expirations in hidden groups next to the view
        /// options; the setter restores them.
        /// </summary>
        public override IList<SettingItem> Settings
        {
            get
            {
                // The panel's entries are added to the base settings list.
                var settings = base.Settings;

                // Each root is saved as a hidden rootsProps group holding Root, ExchangeID,
                // ConnectionID, ShowFairPrice, CustomSpotSymbol and a customExpDates group.
                List<SettingItem> rootsSettings = new List<SettingItem>();
                for (int i = 0; i < this.forwardCurveData.Roots.Count; i++)
                {
                    var rootItem = this.forwardCurveData.Roots[i];
                    var innerSettings = new List<SettingItem>()
                    {
                        new SettingItemString("Root", rootItem.Root),
                        new SettingItemString("ExchangeID", rootItem.ExchangeID),
                        new SettingItemString("ConnectionID", rootItem.ConnectionID),
                        new SettingItemBoolean("ShowFairPrice", rootItem.ShowFairPrice),
                        new SettingItemSymbol("CustomSpotSymbol", rootItem.CustomSpotSymbol),
                    };
                    rootsSettings.Add(new SettingItemGroup("rootsProps", innerSettings) { VisibilityMode = VisibilityMode.Hidden });

                    // Only custom expirations are saved, each as its date and price; contract
                    // expirations come back from the data when the root is added again.
                    List<SettingItem> customExpDatesSettings = new List<SettingItem>();
                    foreach (var expDateItem in rootItem.ExpDates)
                    {
                        if (expDateItem.ItemType == ForwardCurveExpDateItemType.Custom)
                        {
                            var expDateSettings = new List<SettingItem>()
                            {
                                new SettingItemDateTime("ExpDate", expDateItem.ExpDate),
                                new SettingItemDouble("Price", expDateItem.Price),
                            };
                            customExpDatesSettings.Add(new SettingItemGroup("customExpDate", expDateSettings) { VisibilityMode = VisibilityMode.Hidden });
                        }
                    }
                    // The customExpDates group is nested inside rootsProps, which is where the
                    // setter looks for it.
                    innerSettings.Add(new SettingItemGroup("customExpDates", customExpDatesSettings) { VisibilityMode = VisibilityMode.Hidden });
                }
                settings.Add(new SettingItemGroup("roots", rootsSettings) { VisibilityMode = VisibilityMode.Hidden });

                // The number of contracts is the only visible entry, with a minimum of 2.
                settings.Add(new SettingItemInteger("LimitExpDatesAmount", this.ForwardCurveSettings.LimitExpDatesAmount)
                {
                    ValueChangingBehavior = SettingItemValueChangingBehavior.Int100Behavior,
                    Text = loc._("Number of contracts"),
                    VisibilityMode = VisibilityMode.Visible,
                    SortIndex = 100,
                    Minimum = 2
                });

                // Enums are saved as ints; the setter casts them back and selects the combo item
                // with the same int value.
                settings.Add(new SettingItemInteger("CurveType", (int)this.ForwardCurveSettings.CurveType) { VisibilityMode = VisibilityMode.Hidden });
                settings.Add(new SettingItemInteger("InputData", (int)this.ForwardCurveSettings.InputData) { VisibilityMode = VisibilityMode.Hidden });
                settings.Add(new SettingItemInteger("PanelViewType", (int)this.PanelViewType) { VisibilityMode = VisibilityMode.Hidden });
                settings.Add(new SettingItemBoolean("HistoryDate1Enabled", this.ForwardCurveSettings.HistoryDate1Enabled) { VisibilityMode = VisibilityMode.Hidden });
                settings.Add(new SettingItemBoolean("HistoryDate2Enabled", this.ForwardCurveSettings.HistoryDate2Enabled) { VisibilityMode = VisibilityMode.Hidden });
                settings.Add(new SettingItemBoolean("HistoryDate3Enabled", this.ForwardCurveSettings.HistoryDate3Enabled) { VisibilityMode = VisibilityMode.Hidden });
                settings.Add(new SettingItemDateTime("HistoryDate1", this.ForwardCurveSettings.HistoryDate1) { VisibilityMode = VisibilityMode.Hidden });
                settings.Add(new SettingItemDateTime("HistoryDate2", this.ForwardCurveSettings.HistoryDate2) { VisibilityMode = VisibilityMode.Hidden });
                settings.Add(new SettingItemDateTime("HistoryDate3", this.ForwardCurveSettings.HistoryDate3) { VisibilityMode = VisibilityMode.Hidden });

                // The selection is saved as an index into Roots, and only while a root is
                // selected.
                if (this.SelectedRootItem != null)
                {
                    settings.Add(new SettingItemInteger("SelectedItemIndex", this.forwardCurveData.Roots.IndexOf(this.SelectedRootItem)) { VisibilityMode = VisibilityMode.Hidden });
                }
                return settings;
            }

            set
            {
                // The base settings are applied first. The simple values share one try block, so a
                // bad value stops the rest of them, but the roots below are still restored.
                base.Settings = value;
                try
                {
                    var limitExtDatesAmountSettings = value.GetItemByName("LimitExpDatesAmount");
                    if (limitExtDatesAmountSettings != null)
                    {
                        this.ForwardCurveSettings.LimitExpDatesAmount = (int)limitExtDatesAmountSettings.Value;
                    }

                    var curveTypeSettings = value.GetItemByName("CurveType");
                    if (curveTypeSettings != null)
                    {
                        this.ForwardCurveSettings.CurveType = (ForwardCurvePanelCurveType)(int)curveTypeSettings.Value;
                        // The combo item is found by its int value; if none matches, the combo
                        // ends up with no selection while the setting keeps the loaded value.
                        this.curveTypeComboBox.SelectedItem = this.curveTypeComboBox.Items.FirstOrDefault(c => c.Value.Equals((int)this.ForwardCurveSettings.CurveType));
                    }

                    var inputDataSettings = value.GetItemByName("InputData");
                    if (inputDataSettings != null)
                    {
                        this.ForwardCurveSettings.InputData = (ForwardCurvePanelInputData)(int)inputDataSettings.Value;
                        this.inputDataComboBox.SelectedItem = this.inputDataComboBox.Items.FirstOrDefault(c => c.Value.Equals((int)this.ForwardCurveSettings.InputData));
                    }

                    var panelViewTypeSettings = value.GetItemByName("PanelViewType");
                    if (panelViewTypeSettings != null)
                    {
                        // Assigning the property also triggers a layout update.
                        this.PanelViewType = (ForwardCurvePanelViewType)(int)panelViewTypeSettings.Value;
                        this.panelViewTypeComboBox.SelectedItem = this.panelViewTypeComboBox.Items.FirstOrDefault(c => c.Value.Equals((int)this.PanelViewType));
                    }

                    var historyDate1EnabledSettings = value.GetItemByName("HistoryDate1Enabled");
                    if (historyDate1EnabledSettings != null)
                    {
                        this.ForwardCurveSettings.HistoryDate1Enabled = (bool)historyDate1EnabledSettings.Value;
                    }

                    var historyDate2EnabledSettings = value.GetItemByName("HistoryDate2Enabled");
                    if (historyDate2EnabledSettings != null)
                    {
                        this.ForwardCurveSettings.HistoryDate2Enabled = (bool)historyDate2EnabledSettings.Value;
                    }

                    var historyDate3EnabledSettings = value.GetItemByName("HistoryDate3Enabled");
                    if (historyDate3EnabledSettings != null)
                    {
                        this.ForwardCurveSettings.HistoryDate3Enabled = (bool)historyDate3EnabledSettings.Value;
                    }

                    var historyDate1Settings = value.GetItemByName("HistoryDate1");
                    if (historyDate1Settings != null)
                    {
                        this.ForwardCurveSettings.HistoryDate1 = (DateTime)historyDate1Settings.Value;
                    }

                    var historyDate2Settings = value.GetItemByName("HistoryDate2");
                    if (historyDate2Settings != null)
                    {
                        this.ForwardCurveSettings.HistoryDate2 = (DateTime)historyDate2Settings.Value;
                    }

                    var historyDate3Settings = value.GetItemByName("HistoryDate3");
                    if (historyDate3Settings != null)
                    {
                        this.ForwardCurveSettings.HistoryDate3 = (DateTime)historyDate3Settings.Value;
                    }
                }
                catch (Exception e)
                {
                    Core.Instance.Loggers.Log(e);
                }

                // Each root is restored in its own try block, so a broken entry is logged and the
                // other roots still load.
                var rootsSettings = value.GetItemByPath("roots") as SettingItemGroup;
                if (rootsSettings != null)
                {
                    foreach (var item in (List<SettingItem>)rootsSettings.Value)
                    {
                        var innerSettings = item as SettingItemGroup;
                        if (innerSettings != null)
                        {
                            var innerSettingsList = (List<SettingItem>)innerSettings.Value;
                            try
                            {
                                string root = (string)innerSettingsList.GetItemByPath("Root").Value;
                                string exchangeId = (string)innerSettingsList.GetItemByPath("ExchangeID").Value;
                                string connectionID = (string)innerSettingsList.GetItemByPath("ConnectionID").Value;
                                bool showFairPrice = (bool)innerSettingsList.GetItemByPath("ShowFairPrice").Value;
                                Symbol customSpotSymbol = (Symbol)innerSettingsList.GetItemByPath("CustomSpotSymbol").Value;

                                // A root needs a name and a connection; AddForwardCurveRootItem
                                // returns the existing root when one matches, so applying the same
                                // settings twice adds no second tab.
                                if (!string.IsNullOrEmpty(root) && !string.IsNullOrEmpty(connectionID))
                                {
                                    var ri = this.AddForwardCurveRootItem(root, exchangeId, connectionID);
                                    if (ri != null)
                                    {
                                        ri.ShowFairPrice = showFairPrice;
                                        var customExpDatesSettingsGroup = innerSettingsList.GetItemByName("customExpDates") as SettingItemGroup;
                                        if (customExpDatesSettingsGroup != null)
                                        {
                                            foreach (var cedi in (List<SettingItem>)customExpDatesSettingsGroup.Value)
                                            {
                                                var expDateSavedSettings = cedi as SettingItemGroup;
                                                if (expDateSavedSettings != null)
                                                {
                                                    var expDateSettingsList = (List<SettingItem>)expDateSavedSettings.Value;
                                                    var price = (double)expDateSettingsList.GetItemByPath("Price").Value;
                                                    var expDate = (DateTime)expDateSettingsList.GetItemByPath("ExpDate").Value;
                                                    // A custom expiration is created with no reference
                                                    // item and then given its saved price and date.
                                                    var newExpDateItem = ri.AddCustomExpDateItem(null);

                                                    if (newExpDateItem != null)
                                                    {
                                                        newExpDateItem.SetCustomPrice(price);
                                                        newExpDateItem.SetCustomExpDAte(expDate);
                                                    }
                                                }
                                            }
                                        }
                                        // Sorting after all custom expirations are added puts them
                                        // in date order among the contracts.
                                        ri.SortExpDates();
                                        ri.CustomSpotSymbol = customSpotSymbol;
                                    }
                                }
                            }
                            catch (Exception e)
                            {
                                Core.Instance.Loggers.Log(e);
                            }
                        }
                    }
                }

                // A full rebuild is scheduled because roots were added. Each
                // AddForwardCurveRootItem call selects its root, so without a valid
                // SelectedItemIndex the last root processed stays selected.
                this.needFullUpdate = true;
                var selectedItemIndexSettings = value.GetItemByName("SelectedItemIndex") as SettingItemInteger;
                if (selectedItemIndexSettings != null && (int)selectedItemIndexSettings.Value < this.forwardCurveData.Roots.Count)
                {
                    this.SelectedRootItem = this.forwardCurveData.Roots[(int)selectedItemIndexSettings.Value];
                }
            }
        }

        public override IList<SettingItem> SettingsToLayout
        {
            get
            {
                // The layout copy of the settings drops the roots group; every other entry passes
                // through unchanged.
                var settings = base.SettingsToLayout;
                try
                {
                    var rootsSettings = settings.GetItemByName("roots") as SettingItemGroup;
                    if (rootsSettings != null)
                    {
                        settings.Remove(rootsSettings);
                    }
                }
                catch (Exception e)
                {
                    Core.Instance.Loggers.Log(e);
                }

                return settings;
            }
        }

        /// <summary>
        /// Combo values are the enum values as ints, which the setter and the change handlers rely
        /// on when casting back.
        /// </summary>
        private List<ComboItem> GetCurveTypesItems()
        {
            return new List<ComboItem>()
            {
                new ComboItem(loc.key("Price"), (int)ForwardCurvePanelCurveType.Price),
                new ComboItem(loc.key("Term structure"), (int)ForwardCurvePanelCurveType.TermStructure)
            };
        }

        private List<ComboItem> GetInputDataItems()
        {
            return new List<ComboItem>()
            {
                new ComboItem(loc.key("Futures contracts"), (int)ForwardCurvePanelInputData.FuturesContracts),
                new ComboItem(loc.key("First contract spread"), (int)ForwardCurvePanelInputData.FirstContractSpread),
                new ComboItem(loc.key("Second contract spread"), (int)ForwardCurvePanelInputData.SecondContractSpread),
                new ComboItem(loc.key("Third contract spread"), (int)ForwardCurvePanelInputData.ThirdContractSpread)
            };
        }

        private List<ComboItem> GetPanelViewItems()
        {
            return new List<ComboItem>()
            {
                new ComboItem(loc.key("Chart & table"), (int)ForwardCurvePanelViewType.ChartAndTable),
                new ComboItem(loc.key("Chart"), (int)ForwardCurvePanelViewType.Chart),
                new ComboItem(loc.key("Table"), (int)ForwardCurvePanelViewType.Table),
            };
        }

        /// <summary>
        /// Example: name "Price" gives "Price (" + formatted date + ")".
        /// </summary>
        private static string GenerateHistoricalRowLabel(string name, DateTime dt)
        {
            return name + " (" + Core.Instance.TimeUtils.GetFormatedDate(dt) + ")";
        }

        /// <summary>
        /// Maps a group key to its localized title; unknown keys get an empty title.
        /// </summary>
        private string Table_FormatGroup(string groupValue)
        {
            switch (groupValue)
            {
                case TABLE_GENERAL_GROUP:
                    return this.generalGroupLocalized;
                case TABLE_PREMIUM_GROUP:
                    return this.premiumGroupLocalized;
                case TABLE_BASIS_GROUP:
                    return this.basisGroupLocalized;
                case TABLE_HISTORICALDATA_GROUP:
                    return this.historicalGroupLocalized;
                default:
                    return string.Empty;
            }
        }

        /// <summary>
        /// After a root is reinitialized, its expirations may have changed, so both the table and
        /// chart and the history for all roots are rebuilt.
        /// </summary>
        private void ForwardCurveData_OnRootReinitialize()
        {
            this.needFullUpdate = true;
            this.ReloadHistory();
        }

        /// <summary>
        /// A change to the history dates or flags reloads history for all roots; the table picks up
        /// the new values on later ticks.
        /// </summary>
        private void ForwardCurveSettings_OnHisotricalParametersChanged()
        {
            this.ReloadHistory();
        }

        /// <summary>
        /// The chart passes the series Tag; anything that is not a root is ignored.
        /// </summary>
        private void OptionChart_OnRemoveRoot(object obj)
        {
            if (obj is ForwardCurveRootItem rootItem)
            {
                this.RemoveRoot(rootItem);
            }
        }

        /// <summary>
        /// Opens the curve settings screen for the root whose series raised the event.
        /// </summary>
        private void ForwardCurveChart_OnSettingsRoot(object obj)
        {
            if (obj is ForwardCurveRootItem rootItem)
            {
                this.ShowRootSettings(rootItem);
            }
        }

        /// <summary>
        /// Builds the chart's context menu for a point of a root's price series. It returns null,
        /// which means no menu, when the series or point carries no root or expiration tag.
        /// </summary>
        private NativeContextMenu OptionChart_OnContextMenuRequested(ForwardCurveEvnorixChartXYSeries serie, EvnorixXYSeriesModifyableData point)
        {
            try
            {
                var rootItem = serie.Tag as ForwardCurveRootItem;
                if (rootItem == null)
                {
                    return null;
                }
                var expDateItem = point.Tag as ForwardCurveExpDateItem;
                if (expDateItem == null)
                {
                    return null;
                }

                // The menu position defaults to the mouse position and then moves to 15 pixels
                // right of and 10 pixels above the clicked point on screen.
                var location = this.Window.Mouse.Position;

                if (point != null)
                {
                    double y = this.forwardCurveChart.MainWindow.PointsConverter.GetScreenY(point.y) - 10.0d;
                    double x = this.forwardCurveChart.MainWindow.PointsConverter.GetScreenX(point.x) + 15.0d;

                    location = this.forwardCurveChart.PointToScreen((int)x, (int)y);
                }

                NativeContextMenu contextMenu = new NativeContextMenu();

                // Price and date editing are offered only for custom expirations, and only while
                // the chart shows the contracts themselves rather than spreads.
                if (expDateItem.ItemType == ForwardCurveExpDateItemType.Custom &&
                    this.ForwardCurveSettings.InputData == ForwardCurvePanelInputData.FuturesContracts)
                {
                    contextMenu.Items.Add(new NativeMenuItem()
                    {
                        Text = loc._("Edit price"),
                        ClickType = NativeMenuClickType.LeftClick,
                        Action = (item) =>
                        {
                            // In term-structure mode the editor starts from the basis % PA;
                            // otherwise it starts from the price rounded to the tick size.
                            var priceSetting = new SettingItemDouble("price", this.ForwardCurveSettings.CurveType == ForwardCurvePanelCurveType.TermStructure ? expDateItem.BasisPercentPA : expDateItem.Symbol.RoundPriceToTickSize(expDateItem.Price, double.NaN))
                            {
                                UseTradingNumeric = true
                            };

                            // Percent values step by 0.01 with 2 decimals; prices step by one
                            // tick, with as many decimals as the tick size has.
                            if (this.ForwardCurveSettings.CurveType == ForwardCurvePanelCurveType.TermStructure)
                            {
                                priceSetting.Increment = 0.01d;
                                priceSetting.DecimalPlaces = 2;
                            }
                            else
                            {
                                priceSetting.Increment = (double)expDateItem.Symbol.TickSize;
                                priceSetting.DecimalPlaces = CoreMath.GetValuePrecision((decimal)priceSetting.Increment);
                            }

                            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin()
                            {
                                Name = "EditPlugin",
                                Parameters = new PluginParameters()
                                    .Add("SIZE", new Size(110, 30))
                                    .Add("POSITION", location)
                                    .Add("PARAMETER", priceSetting)
                                    .Add("CALLBACK", new Action<object>((responce) =>
                                    {
                                        if (responce is double value)
                                        {
                                            if (this.ForwardCurveSettings.CurveType == ForwardCurvePanelCurveType.TermStructure)
                                            {
                                                // A term-structure entry is turned back into a price
                                                // before it is stored, because the expiration keeps
                                                // its value as a price.
                                                value = expDateItem.GetPriceByPremiumPercentPA(value);
                                            }

                                            // The stored price is rounded to the tick size, and
                                            // the chart is rebuilt at once instead of on the next
                                            // tick.
                                            expDateItem.SetCustomPrice(expDateItem.Symbol.RoundPriceToTickSize(value, double.NaN));
                                            this.UpdateChartData(true);
                                        }
                                    }))
                            });
                        }
                    });

                    contextMenu.Items.Add(new NativeMenuItem()
                    {
                        Text = loc._("Edit date"),
                        ClickType = NativeMenuClickType.LeftClick,
                        Action = (item) =>
                        {
                            // The date is edited as UTC.
                            var pdtPicker = new SettingItemDateTime("expDate", expDateItem.ExpDate)
                            {
                                Format = DatePickerFormat.UTC
                            };

                            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin()
                            {
                                Name = "EditPlugin",
                                Parameters = new PluginParameters()
                                    .Add("SIZE", new Size(110, 30))
                                    .Add("POSITION", location)
                                    .Add("PARAMETER", pdtPicker)
                                    .Add("CALLBACK", new Action<object>((responce) =>
                                    {
                                        if (responce is DateTime date)
                                        {
                                            // A new date can change the order of expirations, so
                                            // they are sorted again and a full rebuild is
                                            // scheduled.
                                            expDateItem.SetCustomExpDAte(date);
                                            rootItem.SortExpDates();
                                            this.needFullUpdate = true;
                                        }
                                    }))
                            });
                        }
                    });

                    contextMenu.Items.Add(new NativeMenuSeparator());
                }

                // Adding a custom forward is always offered and uses the clicked expiration as its
                // reference.
                contextMenu.Items.Add(new NativeMenuItem()
                {
                    Text = loc._("Add custom forward"),
                    ClickType = NativeMenuClickType.LeftClick,
                    Action = (item) =>
                    {
                        rootItem.AddCustomExpDateItem(expDateItem);
                        this.needFullUpdate = true;
                    }
                });

                // Only custom expirations can be removed.
                contextMenu.Items.Add(new NativeMenuItem()
                {
                    Text = loc._("Remove custom forward"),
                    ClickType = NativeMenuClickType.LeftClick,
                    Enabled = expDateItem.ItemType == ForwardCurveExpDateItemType.Custom,
                    Action = (item) =>
                    {
                        rootItem.RemoveCustomExpDateItem(expDateItem);
                        this.needFullUpdate = true;
                    }
                });

                return contextMenu;
            }
            catch (Exception e)
            {
                // Any failure while building the menu is logged and ends with no menu.
                Core.Instance.Loggers.Log(e);
            }

            return null;
        }

        /// <summary>
        /// Handles the end of a point drag: y is read as basis % PA in term-structure mode and
        /// turned into a price, then rounded to the tick size. An incremental chart update follows,
        /// since the set of points does not change.
        /// </summary>
        private void OptionChart_OnPointModified(EvnorixStyledModifyableYAxisLineRenderer arg1, EvnorixXYSeriesModifyableData arg2)
        {
            if (arg2.Tag is ForwardCurveExpDateItem expDateItem)
            {
                var value = arg2.y;

                if (this.ForwardCurveSettings.CurveType == ForwardCurvePanelCurveType.TermStructure)
                {
                    value = expDateItem.GetPriceByPremiumPercentPA(value);
                }

                expDateItem.SetCustomPrice(expDateItem.Symbol.RoundPriceToTickSize(value, double.NaN));
                this.UpdateChartData();
            }
        }

        /// <summary>
        /// Rebuilds the window grid with four rows and one column; rows 1 and 3 carry sizes 100 ×
        /// hKoef and 100. Example: hKoef 1.5 gives 150 against 100.
        /// </summary>
        private void ReinitializeGridStructure(double hKoef = 1.0d)
        {
            // A factor that IsNanOrDefault reports falls back to 1.0.
            if (hKoef.IsNanOrDefault())
            {
                hKoef = 1.0d; // reference to default value
            }

            int shKoef = 100;

            this.Window.ReinitializeGridStructure(new NativeGridDefinition
            {
                Rows = new List<NativeGridItemDefinitionDefinition>
                {
                    new NativeGridItemDefinitionDefinition(true, 100),
                    new NativeGridItemDefinitionDefinition(false, (int)(shKoef * hKoef)),
                    new NativeGridItemDefinitionDefinition(true, 100),
                    new NativeGridItemDefinitionDefinition(false, shKoef),
                },
                Columns = new List<NativeGridItemDefinitionDefinition>
                {
                    new NativeGridItemDefinitionDefinition(false, 100),
                },
            });
        }

        /// <summary>
        /// Opens the symbol lookup limited to futures, 5 by 55 pixels from the window's corner,
        /// with ProcessSymbolsLookupSelection as the callback.
        /// </summary>
        private void ShowSymbolLookup()
        {
            this.Window.InvokeAsync<bool>(() =>
            {
                Rectangle rectBounds = this.Window.Bounds;

                Application.Instance.SendCommand(new ApplicationCommandOpenPlugin()
                {
                    Name = "FuturesSymbolsLookupPlugin",
                    Parameters = new PluginParameters()
                        .Add("CALLBACK", new Action<string, string, string>(this.ProcessSymbolsLookupSelection))
                        .Add("WINDOW_POSITION_TYPE", NativeWindowDefaultPositionType.NearCursor)
                        .Add("POSITION", new Point(rectBounds.Left + 5, rectBounds.Top + 55))
                        .Add("SearchRequest", string.Empty)
                        .Add("SelectionMode", SelectionMode.Normal)
                        .Add("Filtration", new SymbolLookupViewControllerFiltration
                        {
                            FiltrationType = SymbolLookupViewControllerFiltrationType.ByTypes,
                            SymbolTypelist = new List<SymbolType> { SymbolType.Futures }
                        })
                });
                return true;
            });
        }

        private void ProcessSymbolsLookupSelection(string root, string exchangeID, string connectionID)
        {
            // A selection without a root or connection is ignored; the exchange may be empty.
            if (string.IsNullOrEmpty(root) || string.IsNullOrEmpty(connectionID))
            {
                return;
            }

            var ri = this.AddForwardCurveRootItem(root, exchangeID, connectionID);

            if (ri != null)
            {
                // The settings screen opens for both a new root and an existing one.
                this.ShowRootSettings(ri);
            }
        }

        /// <summary>
        /// Returns the matching root if it exists, after selecting it, with no new tab and no
        /// history load. Otherwise it adds the root, its tab and selection, and starts history
        /// loading for it alone. It returns null, changing nothing, when AddRoot gives null.
        /// </summary>
        private ForwardCurveRootItem AddForwardCurveRootItem(string root, string exchangeId, string connectionID)
        {
            // Check if curve already exists for root item
            var exsitingRootItem = this.forwardCurveData.GetRoot(root, exchangeId, connectionID);
            if (exsitingRootItem != null)
            {
                this.SelectedRootItem = exsitingRootItem;
                return exsitingRootItem;
            }

            var newRootItem = this.forwardCurveData.AddRoot(root, exchangeId, connectionID);
            if (newRootItem != null)
            {
                var item = this.CreateTabItem(newRootItem.FullName, newRootItem, true);
                this.tabsToolBarRenderer.AddItem(item);
                this.tabsToolBarRenderer.BGisDirty();

                this.SelectedRootItem = newRootItem;
                // Starting this load cancels any load still running, including one for all roots.
                this.ReloadHistory(newRootItem);
            }

            return newRootItem;
        }

        /// <summary>
        /// The tab's Tag is the root; clicking the tab selects that root, and its close button
        /// removes it.
        /// </summary>
        private ToolBarRendererGroupPanelItem CreateTabItem(string name, object obj, bool isSelected)
        {
            var item = new ToolBarRendererGroupPanelItem()
            {
                Tag = obj,
                Text = name,
                IsSimulated = false,
                AllowClose = true,
                Selected = isSelected,
                AllowBurger = false
            };

            item.OnMouseClick += (a) => { this.SelectedRootItem = a.Tag as ForwardCurveRootItem; };
            item.OnCloseMouseClick += () => { this.ClickOnRemoveRootItem(item); };

            return item;
        }

        private void ClickOnRemoveRootItem(ToolBarRendererGroupPanelItem item)
        {
            this.RemoveRoot((ForwardCurveRootItem)item.Tag);
        }

        /// <summary>
        /// The tab is looked up by Tag before the root leaves the data. If the removed root was
        /// selected, the first remaining root is selected, or none when it was the last.
        /// </summary>
        private void RemoveRoot(ForwardCurveRootItem rootItem)
        {
            ToolBarRendererBaseItem tempItem = this.tabsToolBarRenderer.Items.FirstOrDefault(i => i.Tag == rootItem);
            this.forwardCurveData.RemoveRoot(rootItem);

            this.tabsToolBarRenderer.RemoveItem(tempItem);
            this.tabsToolBarRenderer.BGisDirty();

            if (this.SelectedRootItem == (ForwardCurveRootItem)tempItem.Tag)
            {
                if (this.forwardCurveData.Roots.Count > 0)
                {
                    this.SelectedRootItem = this.forwardCurveData.Roots[0];
                }
                else
                {
                    this.SelectedRootItem = null;
                }
            }

            this.needFullUpdate = true;
        }

        /// <summary>
        /// Before the table menu opens, its add and remove items are enabled according to the
        /// expiration column under the mouse.
        /// </summary>
        protected override void ShowContextMenu(NativeContextMenu contextMenu)
        {
            var expDateItem = this.GetForwardCurveExpDateItemByPoint();

            this.addCustomForwardMenuItem.Enabled = this.SelectedRootItem != null && expDateItem != null;
            this.removeCustomForwardMenuItem.Enabled = this.SelectedRootItem != null && expDateItem != null && expDateItem.ItemType == ForwardCurveExpDateItemType.Custom;
            base.ShowContextMenu(contextMenu);
        }

        /// <summary>
        /// Adds a custom forward next to the expiration under the mouse; a full rebuild is
        /// scheduled even when no expiration was found.
        /// </summary>
        private void AddCustomForwardMenuItemClick(NativeMenuItem item)
        {
            if (this.SelectedRootItem == null)
            {
                return;
            }

            var expDateItem = this.GetForwardCurveExpDateItemByPoint();

            if (expDateItem != null)
            {
                this.SelectedRootItem.AddCustomExpDateItem(expDateItem);
            }

            this.needFullUpdate = true;
        }

        /// <summary>
        /// Maps the last hovered table column to an expiration of the selected root. Example:
        /// column 5 gives ExpDates[2]; technical columns and columns past the last expiration give
        /// null.
        /// </summary>
        private ForwardCurveExpDateItem GetForwardCurveExpDateItemByPoint()
        {
            if (this.table.lastMoveTestInfo != null && this.SelectedRootItem != null)
            {
                int index = this.table.lastMoveTestInfo.ColumnIndex;
                index -= 3; // skip technical columns

                if (index >= 0 && index < this.SelectedRootItem.ExpDates.Count)
                {
                    return this.SelectedRootItem.ExpDates[index];
                }
            }

            return null;
        }

        /// <summary>
        /// Removes the expiration under the mouse, but only if it is custom.
        /// </summary>
        private void RemoveCustomForwardMenuItemClick(NativeMenuItem item)
        {
            if (this.SelectedRootItem == null)
            {
                return;
            }

            var expDateItem = this.GetForwardCurveExpDateItemByPoint();
            if (expDateItem != null && expDateItem.ItemType == ForwardCurveExpDateItemType.Custom)
            {
                this.SelectedRootItem.RemoveCustomExpDateItem(expDateItem);
                this.needFullUpdate = true;
            }
        }

        /// <summary>
        /// Sets which cells of the price, basis % PA and expiration date rows can be edited. Only
        /// custom expirations are editable, and columns outside the expiration range are left as
        /// they are.
        /// </summary>
        private void ProcessEditingInfo()
        {
            if (this.SelectedRootItem == null)
            {
                return;
            }

            if (this.tablePriceRow != null)
            {
                for (int i = 0; i < this.tablePriceRow.cells.Count; i++)
                {
                    var cell = this.tablePriceRow.cells[i];
                    var index = i - 3;

                    if (index >= 0 && index < this.SelectedRootItem.ExpDates.Count)
                    {
                        var rootItem = this.SelectedRootItem.ExpDates[index];

                        // A price cell also needs a symbol, because its step, decimals and minimum
                        // of one tick all come from the tick size.
                        if (rootItem.ItemType == ForwardCurveExpDateItemType.Custom && rootItem.Symbol != null)
                        {
                            cell.ReadOnly = false;
                            cell.QuickTableEditingInfo = new TableEditingInfo()
                            {
                                ControlType = ControlType.TradingNumeric,
                                Settings = new SettingItemDouble(string.Empty, 0.0d)
                                {
                                    Increment = rootItem.Symbol.TickSize,
                                    DecimalPlaces = CoreMath.GetValuePrecision((decimal)rootItem.Symbol.TickSize),
                                    UseTradingNumeric = true,
                                    Minimum = rootItem.Symbol.TickSize
                                }
                            };
                        }
                        else
                        {
                            cell.ReadOnly = true;
                            cell.QuickTableEditingInfo = null;
                        }
                    }
                }
            }

            // Basis % PA cells step by 0.1 with 2 decimals and need no symbol.
            if (this.tableBasisPercentPARow != null)
            {
                for (int j = 0; j < this.tableBasisPercentPARow.cells.Count; j++)
                {
                    var cell = this.tableBasisPercentPARow.cells[j];
                    var index = j - 3;

                    if (index >= 0 && index < this.SelectedRootItem.ExpDates.Count)
                    {
                        if (this.SelectedRootItem.ExpDates[index].ItemType == ForwardCurveExpDateItemType.Custom)
                        {
                            cell.ReadOnly = false;
                            cell.QuickTableEditingInfo = new TableEditingInfo()
                            {
                                ControlType = ControlType.TradingNumeric,
                                Settings = new SettingItemDouble(string.Empty, 0.0d)
                                {
                                    Increment = 0.1d,
                                    DecimalPlaces = 2,
                                    UseTradingNumeric = true,
                                }
                            };
                        }
                        else
                        {
                            cell.ReadOnly = true;
                            cell.QuickTableEditingInfo = null;
                        }
                    }
                }

            }

            // Expiration date cells use a UTC date editor.
            if (this.tableExpDateRow != null)
            {
                for (int j = 0; j < this.tableExpDateRow.cells.Count; j++)
                {
                    var cell = this.tableExpDateRow.cells[j];
                    var index = j - 3;

                    if (index >= 0 && index < this.SelectedRootItem.ExpDates.Count)
                    {
                        if (this.SelectedRootItem.ExpDates[index].ItemType == ForwardCurveExpDateItemType.Custom)
                        {
                            cell.ReadOnly = false;
                            cell.QuickTableEditingInfo = new TableEditingInfo()
                            {
                                ControlType = ControlType.TradingNumeric,
                                Settings = new SettingItemDateTime("date", new DateTime())
                                {
                                    Format = DatePickerFormat.UTC
                                }
                            };
                        }
                        else
                        {
                            cell.ReadOnly = true;
                            cell.QuickTableEditingInfo = null;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Gives the editor the raw price, basis % PA or date of the expiration instead of the
        /// formatted cell text; the expiration is found by the cell's position minus 3.
        /// </summary>
        private object Table_ProcessCellValueBeforeEdit(TableCell cell, TableRow row)
        {
            if (this.SelectedRootItem != null && row == this.tablePriceRow)
            {
                return this.SelectedRootItem.ExpDates[row.cells.IndexOf(cell) - 3].Price;
            }
            else if (this.SelectedRootItem != null && row == this.tableBasisPercentPARow)
            {
                return this.SelectedRootItem.ExpDates[row.cells.IndexOf(cell) - 3].BasisPercentPA;
            }
            else if (this.SelectedRootItem != null && row == this.tableExpDateRow)
            {
                return this.SelectedRootItem.ExpDates[row.cells.IndexOf(cell) - 3].ExpDate;
            }
            else
            {
                return cell.Value;
            }
        }

        /// <summary>
        /// Writes an edited cell back to its expiration. A price edit is stored as is, and a basis
        /// % PA edit is first turned into a price.
        /// </summary>
        private void Table_AfterEditItem(object sender, TableItem item, int index, object value, int comboIndex)
        {
            var row = this.table.RowsArray.FirstOrDefault(it => it.item == item);

            if (row == this.tablePriceRow)
            {
                // Price and basis edits set no full rebuild; the next tick's incremental update
                // shows them.
                this.SelectedRootItem.ExpDates[index - 3].SetCustomPrice((double)value);
            }
            else if (row == this.tableBasisPercentPARow)
            {
                this.SelectedRootItem.ExpDates[index - 3].SetCustomPrice(this.SelectedRootItem.ExpDates[index - 3].GetPriceByPremiumPercentPA((double)value));
            }
            else if (row == this.tableExpDateRow)
            {
                // A date edit can change the column order, so the expirations are sorted again and
                // a full rebuild is scheduled.
                this.SelectedRootItem.ExpDates[index - 3].SetCustomExpDAte((DateTime)value);
                this.SelectedRootItem.SortExpDates();
                this.needFullUpdate = true;
            }
        }

        /// <summary>
        /// Price mode reads prices and term-structure mode reads basis % PA values. The spread
        /// modes replace y and the fair value with the value of the contract 1, 2 or 3 places
        /// further on minus this one; history values are never adjusted. Example:
        /// SecondContractSpread with prices 100, 101 and 103 gives 103 - 100 = 3 at j = 0, and j =
        /// 1 is invalid because 1 + 2 ≥ 3.
        /// </summary>
        private (bool valid, double y, double fairPrice, double history1, double history2, double history3) CalcPrices(ForwardCurveRootItem rootItem, ForwardCurveExpDateItem expItem, int j)
        {
            bool valid = true;
            var useBasis = this.ForwardCurveSettings.CurveType == ForwardCurvePanelCurveType.Price;
            var y = useBasis ? expItem.Price : expItem.BasisPercentPA;
            var fairPrice = useBasis ? expItem.FairPrice : expItem.BasisPercentPAFair;
            var history1 = useBasis ? expItem.HistoryValue1 : expItem.HistoryBasisPercentPA1;
            var history2 = useBasis ? expItem.HistoryValue2 : expItem.HistoryBasisPercentPA2;
            var history3 = useBasis ? expItem.HistoryValue3 : expItem.HistoryBasisPercentPA3;

            if (this.ForwardCurveSettings.InputData != ForwardCurvePanelInputData.FuturesContracts)
            {
                int increment = 1;
                if (this.ForwardCurveSettings.InputData == ForwardCurvePanelInputData.SecondContractSpread)
                {
                    increment = 2;
                }
                else if (this.ForwardCurveSettings.InputData == ForwardCurvePanelInputData.ThirdContractSpread)
                {
                    increment = 3;
                }

                if (j + increment >= rootItem.ExpDates.Count)
                {
                    valid = false;
                }
                else
                {
                    var nextExpDate = rootItem.ExpDates[j + increment];
                    y = (useBasis ? nextExpDate.Price : nextExpDate.BasisPercentPA) - y;
                    fairPrice = (useBasis ? nextExpDate.FairPrice : nextExpDate.BasisPercentPAFair) - fairPrice;
                }
            }

            return (valid, y, fairPrice, history1, history2, history3);
        }

        /// <summary>
        /// Cancels the previous load, stores a new token source and starts the load on the task
        /// factory. A null root means every root is reloaded.
        /// </summary>
        private void ReloadHistory(ForwardCurveRootItem rootItem = null)
        {
            this.cancellationTokenSource?.Cancel();

            var cts = new CancellationTokenSource();
            this.cancellationTokenSource = cts;
            CancellationToken token = cts.Token;
            this.loadingHistoryTask = Task.Factory.StartNew(() =>
            {
                // The token also goes to the history requests, so cancelling stops both the loop
                // and any request in flight.
                this.ReloadHistoryAsync(token, rootItem);
            }, cancellationToken: token);
        }

        /// <summary>
        /// Loads daily bars covering all enabled history dates and takes each date's close for
        /// every contract expiration and for its spot symbol.
        /// </summary>
        private void ReloadHistoryAsync(CancellationToken token, ForwardCurveRootItem rootItem = null)
        {
            try
            {
                // The range runs from the earliest to the latest enabled date. Example: dates on
                // the 5th and 10th enabled give the 5th and the 10th.
                DateTime from = DateTime.MaxValue;
                if (ForwardCurveSettings.HistoryDate1Enabled)
                {
                    from = new DateTime(Math.Min(from.Ticks, ForwardCurveSettings.HistoryDate1.Ticks), DateTimeKind.Utc);
                }
                if (ForwardCurveSettings.HistoryDate2Enabled)
                {
                    from = new DateTime(Math.Min(from.Ticks, ForwardCurveSettings.HistoryDate2.Ticks), DateTimeKind.Utc);
                }
                if (ForwardCurveSettings.HistoryDate3Enabled)
                {
                    from = new DateTime(Math.Min(from.Ticks, ForwardCurveSettings.HistoryDate3.Ticks), DateTimeKind.Utc);
                }

                DateTime to = DateTime.MinValue;
                if (ForwardCurveSettings.HistoryDate1Enabled)
                {
                    to = new DateTime(Math.Max(to.Ticks, ForwardCurveSettings.HistoryDate1.Ticks), DateTimeKind.Utc);
                }
                if (ForwardCurveSettings.HistoryDate2Enabled)
                {
                    to = new DateTime(Math.Max(to.Ticks, ForwardCurveSettings.HistoryDate2.Ticks), DateTimeKind.Utc);
                }
                if (ForwardCurveSettings.HistoryDate3Enabled)
                {
                    to = new DateTime(Math.Max(to.Ticks, ForwardCurveSettings.HistoryDate3.Ticks), DateTimeKind.Utc);
                }

                // Old history values of the roots being loaded are cleared first, so dates that
                // are now disabled or not found show blank rather than stale values.
                foreach (var root in this.forwardCurveData.Roots)
                {
                    if (rootItem == null || rootItem == root)
                    {
                        foreach (var expDateItem in root.ExpDates)
                        {
                            expDateItem.HistoryValue1 = expDateItem.HistoryValue2 = expDateItem.HistoryValue3 = double.NaN;
                            expDateItem.HistoryLastValue1 = expDateItem.HistoryLastValue2 = expDateItem.HistoryLastValue3 = double.NaN;
                        }
                    }
                }

                // With no date enabled, the method stops here, after the values have been cleared.
                if (from == DateTime.MaxValue || to == DateTime.MinValue)
                {
                    return;
                }

                // A day of margin is added on each side, and the end is capped at the current UTC
                // time. Example: the 5th to the 10th becomes the 4th to the 11th.
                from = from.AddDays(-1);
                to = to.AddDays(1);
                if (to > Core.Instance.TimeUtils.DateTimeUtcNow)
                {
                    to = Core.Instance.TimeUtils.DateTimeUtcNow;
                }

                // Spot history is kept across expirations and fetched again only when the spot
                // symbol changes; it is requested without an end time.
                HistoricalData spotHistoricalData = null;
                for (int rootIndex = 0; rootIndex < this.forwardCurveData.Roots.Count; rootIndex++)
                {
                    if (rootItem == null || rootItem == this.forwardCurveData.Roots[rootIndex])
                    {
                        for (int expDateIndex = 0; expDateIndex < this.forwardCurveData.Roots[rootIndex].ExpDates.Count; expDateIndex++)
                        {
                            var expDateItem = this.forwardCurveData.Roots[rootIndex].ExpDates[expDateIndex];
                            // Custom expirations have no contract history and keep NaN.
                            if (expDateItem.ItemType != ForwardCurveExpDateItemType.Custom)
                            {
                                var symbol = expDateItem.Symbol;

                                var historicalData = symbol.GetHistory(new HistoryRequestParameters
                                {
                                    Symbol = expDateItem.Symbol,
                                    Aggregation = new HistoryAggregationTime(Period.DAY1, expDateItem.Symbol.HistoryType),
                                    CancellationToken = token,
                                    FromTime = from,
                                    ToTime = to
                                });

                                // GetIndexByTime returns a fractional index, which is rounded to
                                // the nearest bar; values below 0 or past the end leave that
                                // history value NaN.
                                if (historicalData.Count > 0)
                                {
                                    if (ForwardCurveSettings.HistoryDate1Enabled)
                                    {
                                        var d1 = historicalData.GetIndexByTime(ForwardCurveSettings.HistoryDate1.Ticks);
                                        if (d1 >= 0.0d && d1 < historicalData.Count)
                                        {
                                            expDateItem.HistoryValue1 = historicalData[(int)Math.Round(d1)][PriceType.Close];
                                        }
                                    }

                                    if (ForwardCurveSettings.HistoryDate2Enabled)
                                    {
                                        var d2 = historicalData.GetIndexByTime(ForwardCurveSettings.HistoryDate2.Ticks);
                                        if (d2 >= 0.0d && d2 < historicalData.Count)
                                        {
                                            expDateItem.HistoryValue2 = historicalData[(int)Math.Round(d2)][PriceType.Close];
                                        }
                                    }

                                    if (ForwardCurveSettings.HistoryDate3Enabled)
                                    {
                                        var d3 = historicalData.GetIndexByTime(ForwardCurveSettings.HistoryDate3.Ticks);
                                        if (d3 >= 0.0d && d3 < historicalData.Count)
                                        {
                                            expDateItem.HistoryValue3 = historicalData[(int)Math.Round(d3)][PriceType.Close];
                                        }
                                    }

                                    if (expDateItem.SpotSymbol != null)
                                    {
                                        if (spotHistoricalData == null || spotHistoricalData.Symbol != expDateItem.SpotSymbol)
                                        {
                                            spotHistoricalData = expDateItem.SpotSymbol.GetHistory(new HistoryRequestParameters
                                            {
                                                Symbol = expDateItem.SpotSymbol,
                                                Aggregation = new HistoryAggregationTime(Period.DAY1, expDateItem.SpotSymbol.HistoryType),
                                                CancellationToken = token,
                                                FromTime = from,
                                            });
                                        }

                                        if (spotHistoricalData != null && spotHistoricalData.Count > 0)
                                        {
                                            if (ForwardCurveSettings.HistoryDate1Enabled)
                                            {
                                                var d1Spot = spotHistoricalData.GetIndexByTime(ForwardCurveSettings.HistoryDate1.Ticks);
                                                if (d1Spot >= 0.0d && d1Spot < spotHistoricalData.Count)
                                                {
                                                    expDateItem.HistoryLastValue1 = spotHistoricalData[(int)Math.Round(d1Spot)][PriceType.Close];
                                                }
                                            }

                                            if (ForwardCurveSettings.HistoryDate2Enabled)
                                            {
                                                var d2Spot = spotHistoricalData.GetIndexByTime(ForwardCurveSettings.HistoryDate2.Ticks);
                                                if (d2Spot >= 0.0d && d2Spot < spotHistoricalData.Count)
                                                {
                                                    expDateItem.HistoryLastValue2 = spotHistoricalData[(int)Math.Round(d2Spot)][PriceType.Close];
                                                }
                                            }

                                            if (ForwardCurveSettings.HistoryDate3Enabled)
                                            {
                                                var d3Spot = spotHistoricalData.GetIndexByTime(ForwardCurveSettings.HistoryDate3.Ticks);
                                                if (d3Spot >= 0.0d && d3Spot < spotHistoricalData.Count)
                                                {
                                                    expDateItem.HistoryLastValue3 = spotHistoricalData[(int)Math.Round(d3Spot)][PriceType.Close];
                                                }
                                            }
                                        }
                                    }
                                }

                                // Cancellation is checked after each expiration; returning here
                                // skips the scale reset, while the finally block still clears the
                                // task field.
                                if (token.IsCancellationRequested)
                                {
                                    return;
                                }
                            }
                        }
                    }
                }

                // Once new history values are in, the chart scales are reset so the historical
                // curves come into view.
                this.forwardCurveChart.ResetScales();
            }
            catch (Exception e)
            {
                Core.Instance.Loggers.Log(e);
            }
            finally
            {
                this.loadingHistoryTask = null;
            }
        }

        /// <summary>
        /// Opens the curve settings screen for a root, with the root's fair-price flag and custom
        /// spot symbol filled in.
        /// </summary>
        private void ShowRootSettings(ForwardCurveRootItem rootItem)
        {
            var curveSettings = new CurveSettings()
            {
                AllowRoot = true,
                AllowSpotSymbol = true,
                AllowFairPrice = true,
                ShowFairPrice = rootItem.ShowFairPrice,
                Root = rootItem.Root,
                ConnectionID = rootItem.ConnectionID,
                SpotSymbol = rootItem.CustomSpotSymbol,
                RootItem = rootItem
            };

            if (curveSettings.AllowFairPrice == false && curveSettings.AllowSpotSymbol == false)
            {
                return;
            }

            // Applies only the parts the screen allowed. The panel picks up the changes on later
            // refreshes, since this callback schedules no update.
            void callback(CurveSettings obj)
            {
                if (obj.AllowFairPrice)
                {
                    rootItem.ShowFairPrice = obj.ShowFairPrice;
                }

                if (obj.AllowSpotSymbol)
                {
                    rootItem.CustomSpotSymbol = obj.SpotSymbol;
                }
            }

            // The screen opens 320 by 55 pixels from the window's corner. Its Marker joins the
            // panel ID and the root's full name, so each root has its own marker.
            this.Window.InvokeAsync(() =>
            {
                Rectangle rectBounds = this.Window.Bounds;

                Point position = new Point(rectBounds.Left + 320, rectBounds.Top + 55);

                PluginParameters parameters = new PluginParameters()
                                              .Add("WINDOW_POSITION_TYPE", NativeWindowDefaultPositionType.NearCursor)
                                              .Add("POSITION", position)
                                              .Add("PARAMETER", curveSettings)
                                              .Add("CALLBACK", (Action<CurveSettings>)callback);

                Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
                {
                    Name = "CurveSettingsScreen",
                    Parameters = parameters,
                    Marker = this.ID + rootItem.FullName
                });
                return true;
            });
        }
    }
}
