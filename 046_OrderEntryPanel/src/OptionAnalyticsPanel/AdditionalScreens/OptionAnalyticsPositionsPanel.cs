/*
 * Shows paper order requests and filtered real account positions in one grouped table, with a
 * toolbar and a context menu, and turns cell edits, button clicks and menu picks into calls on an
 * OptionAnalyticsProcessor or into Core.Instance.ClosePosition requests. Initialize builds the
 * table, menu and toolbar; Populate fills the real rows and records their position ids in the
 * processor's RealPositionsSelectedCache. The Processor setter subscribes to request added,
 * modified and removed events, which add, refresh and remove paper rows. A paper row and its
 * request are linked by TestRealTableRowId, set when the row is added. Column positions come from
 * columnChecker, though several handlers use literal column indexes.
 */
namespace OptionAnalyticsPanel.AdditionalScreens
{
    using global::OptionAnalyticsPanel.Business;
    using global::OptionAnalyticsPanel.Extensions;
    using global::OptionAnalyticsPanel.InnerRenderers;
    using System;
    using System.Collections.Generic;
    using System.Drawing;
    using System.Linq;
    using System.Threading.Tasks;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Utils;
    using TradingPlatform.PresentationLayer.Plugins;
    using TradingPlatform.PresentationLayer.Plugins.Collections;
    using TradingPlatform.PresentationLayer.Renderers.Table;
    using TradingPlatform.PresentationLayer.Renderers.Toolbar;
    using TradingPlatform.PresentationLayer.Renderers.Toolbar.BaseItems;
    using global::OptionAnalyticsPanel.AdditionalScreens.Strategies;
    using global::OptionAnalyticsPanel.Components;

    /// <summary>
    /// Creates panel which allows to place orders
    /// </summary>
    public class OptionAnalyticsPositionsPanel : Plugin
    {
        /// <summary>
        /// Panels sending source string
        /// </summary>
        private const string OPTIONANALYTICS_PANEL_SENDING_SOURCE = "Options Analytics";

        #region Fields

        /// <summary>
        /// Supplies the column index for each editable column and the Has... flags that decide
        /// which editors InitializeRowEditingInfo attaches; the edit, button and group-row handlers
        /// compare the clicked index against these ids to choose an action.
        /// </summary>
        internal TestAndRealTableColumnChecker columnChecker = new TestAndRealTableColumnChecker();

        /// <summary>
        /// The symbol
        /// </summary>
        private Symbol symbol = null;

        /// <summary>
        /// Current account
        /// </summary>
        private Account currentAccount;

        /// <summary>
        /// Height in pixels reserved at the top of the panel for the toolbar; OnLayoutUpdated
        /// pushes the table's top margin down by this amount only while ShowToolBar is on.
        /// </summary>
        protected const int MAIN_TOOLBAR_HEIGHT = 30;

        /// <summary>
        /// Rows table
        /// </summary>
        internal TestAndRealPositionTable positionsTable;

        /// <summary>
        /// The main tool bar renderer
        /// </summary>
        private ToolBarRenderer mainToolBarRenderer;

        /// <summary>
        /// CreateButton makes every toolbar button disabled; UpdateButtonEnability,
        /// UpdateClosePositionButtonEnability and Instance_PositionAdded are what enable them.
        /// </summary>
        private ToolBarRendererButtonItem addUnderlierButtonItem;
        private ToolBarRendererButtonItem addStrategyButtonItem;
        private ToolBarRendererButtonItem cancelPaperButtonItem;
        private ToolBarRendererButtonItem closePositionButtonItem;
        private ToolBarRendererButtonItem placePaperButtonItem;
        /// <summary>
        /// Holds the paper requests, strategy groups and selection caches that the table mirrors;
        /// assigned through the Processor property, which also wires its events.
        /// </summary>
        private OptionAnalyticsProcessor processor;

        /// <summary>
        /// These context-menu items get their Enabled, Visible and Checked state from
        /// UpdateContextItemsState each time the menu opens, and their text from Localize.
        /// </summary>
        protected NativeMenuItem removeStrategyMenuItem;
        protected NativeMenuItem createCustomStrategyMenuItem;
        protected NativeMenuItem excludeFromStrategyMenuItem;
        protected NativeMenuItem ungroupStrategyMenuItem;
        protected NativeMenuItem removePaperMenuItem;
        protected NativeMenuItem analysePaperMenuItem;

        /// <summary>
        /// Shown only while at least one real position row is selected.
        /// </summary>
        private NativeMenuItem closePositionMenuItem;

        /// <summary>
        /// Captions returned by PositionsTable_FormatGroup for the two fixed group values; they
        /// stay null until Localize has run.
        /// </summary>
        private string localizedPaperGroupName;
        private string localizedRealGroupName;

        #endregion Fields

        #region Static Methods

        /// <summary>
        /// Gets the info.
        /// </summary>
        /// <returns></returns>
        public static PluginInfo GetInfo()
        {
            // Registration data for the panel; the title text goes through loc.key and the window
            // is created with browser usage turned off.
            return new PluginInfo
            {
                Name = "OptionAnalyticsPositionsPanel",
                FolderName = "OptionAnalyticsPanel",
                Title = loc.key("Test & Real positions"),
                WindowParameters = new NativeWindowParameters(NativeWindowParameters.Panel)
                {
                    BrowserUsageType = BrowserUsageType.No
                }
            };
        }

        #endregion Static Methods

        #region Properties

        /// <summary>
        /// Gets the current symbol.
        /// </summary>
        /// <value>The current symbol.</value>
        public override Symbol CurrentSymbol
        {
            get
            {
                return this.symbol;
            }
            // The add-underlier button depends on the current symbol and its trading state, so the
            // toolbar is re-evaluated on every assignment.
            set
            {
                this.symbol = value;
                this.UpdateButtonEnability();
            }
        }

        /// <summary>
        /// Current account
        /// </summary>
        public override Account CurrentAccount
        {
            get
            {
                return this.currentAccount;
            }
            // Only stored here; it is read by IsPaperRequestSupported for the trading check and by
            // PositionsTable_TableFormatTotal for currency formatting.
            set
            {
                this.currentAccount = value;
            }
        }

        /// <summary>
        /// Get the toolbar from window toolbar button panel
        /// </summary>
        protected override ToolBarRenderer TopToolBar
        {
            get
            {
                return mainToolBarRenderer;
            }
        }

        public OptionAnalyticsProcessor Processor
        {
            get
            {
                return this.processor;
            }

            // Swaps the processor: handlers come off the old one and go onto the new one. The new
            // value must not be null, and positionsTable must already exist, so Initialize has to
            // run before this setter.
            set
            {
                // Detaching first keeps events from the previous processor from adding or removing
                // rows in this table.
                if (this.processor != null)
                {
                    this.processor.OnRequestAdded -= this.Processor_OnRequestAdded;
                    this.processor.OnRequestModified -= this.Processor_OnRequestModify;
                    this.processor.OnRequestRemoved -= this.Processor_OnRequestRemoved;
                }
                this.processor = value;
                this.positionsTable.PaperPositionsProcessor = value;
                this.processor.OnRequestAdded += this.Processor_OnRequestAdded;
                this.processor.OnRequestModified += this.Processor_OnRequestModify;
                this.processor.OnRequestRemoved += this.Processor_OnRequestRemoved;
                // Seeds the new processor's selection cache with the id of each position that
                // passes DataObjectFilter; with no filter set, nothing is added.
                // CallSelectedChanged then tells listeners that the selection was rebuilt.
                foreach (Position position in Core.Instance.Positions)
                {
                    if (DataObjectFilter != null && DataObjectFilter(position))
                    {
                        this.processor.RealPositionsSelectedCache.Add(position.Id);
                    }
                }
                this.processor.CallSelectedChanged();
            }
        }

        /// <summary>
        /// When an override returns false, Initialize and Dispose skip the Core position events and
        /// Populate adds no real rows, so the table holds only paper requests.
        /// </summary>
        protected virtual bool ShowPositionGroup => true;

        #endregion Properties

        #region Public Methods

        /// <summary>
        /// Initializes this instance.
        /// </summary>
        public override void Initialize()
        {
            // The base plugin must be initialized first, because the table and toolbar below are
            // built on this.Window.
            base.Initialize();

            // The table is created before anything else here, since column setup, event wiring and
            // context-menu items all refer to it.
            this.positionsTable = new TestAndRealPositionTable(this.Window);

            // Builds the columns and turns on summed totals and group-row editors at fixed column
            // indexes, which the total and group handlers below depend on.
            InitializeTableColumns();

            //Add total row at the bottom to display total value for the column
            this.positionsTable.ShowTotal = true;

            //Set table grouping by the column in the columns array. The 0 - group by first column
            this.positionsTable.GroupIndex = this.columnChecker.GroupColumnId;

            //Set sorting by the column in the columns array. The 0 - sort by first column
            this.positionsTable.SortIndex = 0;

            //When grouping is enabled , allows or not allows expanding
            this.positionsTable.DefaultExpandGroupRow = true;

            //Add the event handler for cell right click
            this.positionsTable.ContextMenuReady += this.ShowContextMenu;

            //Add the event handler for column right click
            this.positionsTable.HeaderContextMenuReady += this.ShowHeaderContextMenu;

            //Add the event handler for editing a cell
            this.positionsTable.AfterEditItem += this.PositionsTable_AfterEditItem;

            // Per-row button cells (place and remove) are routed to
            // PositionsTable_AfterButtonItem, which first ignores clicks on disabled buttons.
            this.positionsTable.AfterButtonItem += this.PositionsTable_AfterButtonItem;

            // FormatGroup turns raw group values into captions; TableFormatTotal formats the total
            // cells of the summed columns for the whole table and for each group.
            this.positionsTable.FormatGroup += this.PositionsTable_FormatGroup;
            this.positionsTable.TableFormatTotal += PositionsTable_TableFormatTotal;

            // Clicks on group-row editors act on every paper request in that group, through
            // ProcessGroupRowButtonItemHandler.
            this.positionsTable.AfterGroupRowButtonItem += this.PositionsTable_AfterGroupRowButtonItem;

            // AllowGroupRowEditingInfo decides which group cells show an editor;
            // ProcessCellValueBeforeEdit turns strike and side cells into SelectItem values that
            // match the combo editors.
            this.positionsTable.AllowGroupRowEditingInfo += PositionsTable_AllowGroupRowEditingInfo;
            this.positionsTable.ProcessCellValueBeforeEdit += PositionsTable_ProcessCellValueBeforeEdit;

            // Supplies the caption or check state shown in each group-row editor.
            this.positionsTable.GetValueForGroupRowEditingInfo += this.PositionsTable_GetValueForGroupRowEditingInfo;

            //Add item to the context menu
            this.positionsTable.ContextMenuItems.Add(this.closePositionMenuItem = new NativeMenuItem()
            {
                Action = (e) => { this.OnClosePositionMenuItem_Click(); }
            });
            // Separators split the menu into close, strategy and paper sections.
            this.positionsTable.ContextMenuItems.Add(new NativeMenuSeparator());
            this.positionsTable.ContextMenuItems.Add(this.createCustomStrategyMenuItem = new NativeMenuItem()
            {
                Action = (e) => { this.OnCreateCustomStrategyMenuItem_Click(); }
            });
            this.positionsTable.ContextMenuItems.Add(this.excludeFromStrategyMenuItem = new NativeMenuItem()
            {
                Action = (e) => { this.OnExcludeFromStrategyMenuItem_Click(); }
            });
            this.positionsTable.ContextMenuItems.Add(this.ungroupStrategyMenuItem = new NativeMenuItem()
            {
                Action = (e) => { this.OnUngroupStrategyMenuItem_Click(); }
            });
            this.positionsTable.ContextMenuItems.Add(this.removeStrategyMenuItem = new NativeMenuItem()
            {
                Action = (e) => { this.OnRemoveStrategyMenuItem_Click(); }
            });
            this.positionsTable.ContextMenuItems.Add(new NativeMenuSeparator());
            // Checkable: UpdateContextItemsState sets Checked when every selected paper is already
            // analysed, and the action applies the opposite state.
            this.positionsTable.ContextMenuItems.Add(this.analysePaperMenuItem = new NativeMenuItem
            {
                IsCheckable = true,
                Action = (e) => { this.OnAnalysePaperMenuItem_Click(); }
            });
            this.positionsTable.ContextMenuItems.Add(this.removePaperMenuItem = new NativeMenuItem()
            {
                Action = (e) => { this.OnRemovePaperMenuItem_Click(); }
            });

            //Add event handler for the right click on the settings gear
            this.positionsTable.OnSettingsContextMenuClick += this.Table_OnSettingsContextMenuClick;

            //Add a toolbar
            this.mainToolBarRenderer = new ToolBarRenderer(this.Window);
            // The toolbar must be initialized before items are added; the top padding is 5 and the
            // bottom padding 0, so the buttons sit close to the table.
            this.mainToolBarRenderer.Initialize();
            this.mainToolBarRenderer.Padding = new NativeThickness(5, 5, 5, 0);
            // The add buttons sit on the left; place, cancel and close are aligned right, and only
            // the place button uses the Active colour style.
            this.mainToolBarRenderer.AddItem(this.addUnderlierButtonItem = this.CreateButton(loc.key("Add underlier"),
                ToolBarRendererBaseItemHorizontalAligment.Left,
                ToolBarRendererButtonItemColorStyle.Inactive));
            this.mainToolBarRenderer.AddItem(new ToolBarRendererSeparatorItem() { Padding = 5, Size = 20, StartCoord = 5 });
            this.mainToolBarRenderer.AddItem(this.addStrategyButtonItem = this.CreateButton(loc.key("Add strategy"),
                ToolBarRendererBaseItemHorizontalAligment.Left,
                ToolBarRendererButtonItemColorStyle.Inactive));

            this.mainToolBarRenderer.AddItem(this.placePaperButtonItem = this.CreateButton(loc.key("Place paper"),
                ToolBarRendererBaseItemHorizontalAligment.Right,
                ToolBarRendererButtonItemColorStyle.Active));
            this.mainToolBarRenderer.AddItem(this.cancelPaperButtonItem = this.CreateButton(loc.key("Cancel paper"),
                ToolBarRendererBaseItemHorizontalAligment.Right));
            this.mainToolBarRenderer.AddItem(new ToolBarRendererSeparatorItem() { Padding = 5, Size = 20, StartCoord = 5, HorizontalAligment = ToolBarRendererBaseItemHorizontalAligment.Right });
            this.mainToolBarRenderer.AddItem(this.closePositionButtonItem = this.CreateButton(loc.key("Close positions")
                , ToolBarRendererBaseItemHorizontalAligment.Right));

            // Click handlers are wired after all buttons exist; each one delegates to the
            // processor or to Core, mostly on a background task.
            this.addUnderlierButtonItem.OnMouseClick += this.AddUnderlierButtonItem_OnMouseClick;
            this.addStrategyButtonItem.OnMouseClick  += this.AddStrategyButtonItem_OnMouseClick;
            this.cancelPaperButtonItem.OnMouseClick  += this.CancelPaperButtonItem_OnMouseClick;
            this.placePaperButtonItem.OnMouseClick   += this.PlacePaperButtonItem_OnMouseClick;
            this.closePositionButtonItem.OnMouseClick+= this.ClosePositionButtonItem_OnMouseClick;

            // Real positions are tracked live only when the position group is shown; Dispose
            // removes these handlers under the same condition.
            if (ShowPositionGroup)
            {
                //Add event handlers
                Core.Instance.PositionAdded += this.Instance_PositionAdded;
                Core.Instance.PositionRemoved += this.Instance_PositionRemoved;
            }
        }

        /// <summary>
        /// Populates this instance.
        /// </summary>
        /// <param name="args">Arguments</param>
        public override void Populate(PluginParameters args = null)
        {
            // Rebuilds the table from Core.Instance.Positions. Group expansion state is saved
            // before clearing and drawing is suspended during the rebuild, then regrouping and
            // resorting restore order once drawing resumes.
            base.Populate(args);

            if (ShowPositionGroup)
            {
                //First save the collapsed/expanded state of the rows
                //it is need to restore collapsed/expanded state after populating
                this.positionsTable.SaveGroupsState();

                //Call SuspendDrawing to disable repaint event. Actually it is hide the table control
                //It is increase populating speed
                this.positionsTable.SuspendDrawing = true;

                //Clear all rows before populating
                this.positionsTable.ClearAll();

                // Ids are collected during the loop and handed to the processor afterwards; if no
                // processor is set yet they are dropped here, and the Processor setter seeds the
                // cache later instead.
                List<string> selectedItemsIDCache = new List<string>();

                foreach (Position position in Core.Instance.Positions)
                {
                    if (DataObjectFilter != null && DataObjectFilter(position))
                    {
                        selectedItemsIDCache.Add(position.Id);

                        TableRow addedRow = this.positionsTable.AddItem(this.CreateRealPositionTableItem(position));
                        // AddItem can return null, so editors are attached only when a row was
                        // actually created.
                        if (addedRow != null)
                        {
                            this.InitializeRowEditingInfo(addedRow, position);
                        }
                    }
                }

                // Ids are added again on each Populate; no duplicate check is made here.
                if (this.processor != null)
                {
                    foreach (string id in selectedItemsIDCache)
                    {
                        this.processor.RealPositionsSelectedCache.Add(id);
                    }
                    this.processor.CallSelectedChanged();
                }

                // Regroup runs while drawing is still suspended; Resort runs after drawing resumes
                // so the rebuilt rows are sorted.
                this.positionsTable.Regroup();

                //After finish populating call SuspendDrawing = false. It is enable repainting event. Actually it is show the table control
                this.positionsTable.SuspendDrawing = false;

                //Need to sort rows again
                this.positionsTable.Resort();
            }
            // Button states and the processor's own Populate run even when real positions are
            // hidden.
            this.UpdateButtonEnability();
            this.UpdateClosePositionButtonEnability();
            this.processor?.Populate();
        }

        /// <summary>
        /// Gets or sets the settings.
        /// </summary>
        /// <value>The settings.</value>
        public override IList<SettingItem> Settings
        {
            // The getter appends the table's settings to the base list; the setter hands the same
            // list to both, so each one reads its own entries from it.
            get
            {
                var settings = base.Settings;
                settings.AddRange(this.positionsTable.Settings);
                return settings;
            }
            set
            {
                base.Settings = value;
                this.positionsTable.Settings = value;
            }
        }

        /// <summary>
        /// Called when plugin layout updated.
        /// </summary>
        protected override void OnLayoutUpdated()
        {
            base.OnLayoutUpdated();

            if (this.positionsTable != null)
            {
                // With the toolbar shown, the table starts MAIN_TOOLBAR_HEIGHT (30) pixels below
                // the non-client margin; without it, at the margin itself.
                this.positionsTable.Layout.Margin = base.NonClientMargin.AddTop(base.ShowToolBar ? MAIN_TOOLBAR_HEIGHT : 0);
            }
            if (this.mainToolBarRenderer != null && base.ShowToolBar)
            {
                // The toolbar takes the same non-client margin and is pinned to the top at the
                // reserved height, so it fills the gap left above the table.
                this.mainToolBarRenderer.Layout.Margin = base.NonClientMargin;
                this.mainToolBarRenderer.Layout.VerticalAlignment = NativeVerticalAlignment.Top;
                this.mainToolBarRenderer.Layout.Height = MAIN_TOOLBAR_HEIGHT;
            }
        }

        /// <summary>
        /// Localizes this instance.
        /// </summary>
        public override void Localize()
        {
            // Each control is null-checked, because Localize can run before Initialize has created
            // the buttons and menu items.
            base.Localize();

            if (this.addUnderlierButtonItem != null)
            {
                this.addUnderlierButtonItem.Tooltip = loc._("Add paper position on underlier symbol");
            }
            if (this.placePaperButtonItem != null)
            {
                this.placePaperButtonItem.Tooltip = loc._("Place all paper positions");
            }
            if (this.cancelPaperButtonItem != null)
            {
                this.cancelPaperButtonItem.Tooltip = loc._("Cancel all paper positions");
            }
            if (this.closePositionButtonItem != null)
            {
                this.closePositionButtonItem.Tooltip = loc._("Close all real positions");
            }
            if (this.closePositionMenuItem != null)
            {
                this.closePositionMenuItem.Text = loc._("Close Position");
            }
            if (this.removeStrategyMenuItem != null)
            {
                this.removeStrategyMenuItem.Text = loc._("Remove strategy");
            }
            if (this.createCustomStrategyMenuItem != null)
            {
                this.createCustomStrategyMenuItem.Text = loc._("Create strategy");
            }
            if (this.excludeFromStrategyMenuItem != null)
            {
                this.excludeFromStrategyMenuItem.Text = loc._("Exclude from strategy");
            }
            if (this.ungroupStrategyMenuItem != null)
            {
                this.ungroupStrategyMenuItem.Text = loc._("Ungroup strategy");
            }
            if (this.analysePaperMenuItem != null)
            {
                this.analysePaperMenuItem.Text = loc._("Analyse paper");
            }
            if (this.removePaperMenuItem != null)
            {
                this.removePaperMenuItem.Text = loc._("Remove paper");
            }

            // Stored rather than applied, because PositionsTable_FormatGroup reads them each time
            // a group caption is drawn.
            this.localizedPaperGroupName = loc._("Paper  positions");
            this.localizedRealGroupName  = loc._("Real positions");
        }

        /// <summary>
        /// Called when async timer elapsed.
        /// </summary>
        public override void OnAsyncTimer()
        {
            // Forwards the plugin's timer tick so the table can refresh its rows.
            base.OnAsyncTimer();

            if (this.positionsTable != null)
                this.positionsTable.OnTickAsync();
        }

        /// <summary>
        /// Updates the settings.
        /// </summary>
        public override void UpdateSettings()
        {
            base.UpdateSettings();

            // The global AbbreviateVolumes setting is unboxed as bool into a static on the column
            // definition, so it applies to all tables using that definition; UpdateAllItems then
            // redraws the cells with the new format.
            TestAndRealPositionColumnDefinition.AbbreviateVolumes = (bool)Application.Instance.Settings.GetSettingValue("AbbreviateVolumes");

            this.positionsTable.UpdateAllItems();
        }

        /// <summary>
        /// Menu item states depend on the current row selection, so they are recomputed just before
        /// the menu is shown.
        /// </summary>
        protected override void ShowContextMenu(NativeContextMenu contextMenu)
        {
            this.UpdateContextItemsState();
            base.ShowContextMenu(contextMenu);
        }

        /// <summary>
        /// Example: two paper rows selected, one with a StrategyId and one analysed: create,
        /// remove-strategy, exclude and ungroup are enabled, analyse is visible but unchecked (not
        /// all are selected), remove-paper is visible, and close-position is hidden because no real
        /// row is selected.
        /// </summary>
        protected virtual void UpdateContextItemsState()
        {
            var selectedPapers = this.GetSelectedRequests();
            var selectedStrategyPapers = this.GetSelectedStrategyRequests();
            var selectedRealPositions = this.GetSelectedRealPositionsItems();
            this.closePositionMenuItem.Visible = this.closePositionMenuItem.Enabled = selectedRealPositions.Count > 0;
            this.removeStrategyMenuItem.Enabled = selectedStrategyPapers.Count > 0;
            this.excludeFromStrategyMenuItem.Enabled = selectedStrategyPapers.Count > 0;
            this.ungroupStrategyMenuItem.Enabled = selectedStrategyPapers.Count > 0;
            this.createCustomStrategyMenuItem.Enabled = selectedPapers.Count > 0;
            this.analysePaperMenuItem.Enabled = this.analysePaperMenuItem.Visible = selectedPapers.Count > 0;
            this.analysePaperMenuItem.Checked = selectedPapers.Count > 0 && selectedPapers.All(i => i.IsSelected);
            this.removePaperMenuItem.Enabled = this.removePaperMenuItem.Visible = selectedPapers.Count > 0;
        }

        /// <summary>
        /// Frees this instance.
        /// </summary>
        public override void Dispose()
        {
            // Teardown: table and toolbar are disposed, and the processor and Core handlers are
            // detached so events no longer reach a disposed table. The Core check mirrors the
            // condition used in Initialize.
            base.Dispose();

            if (this.positionsTable != null)
            {
                this.positionsTable.HeaderContextMenuReady -= this.ShowHeaderContextMenu;
                this.positionsTable.Dispose();
            }
            this.mainToolBarRenderer?.Dispose();
            if (this.processor != null)
            {
                this.processor.OnRequestAdded -= this.Processor_OnRequestAdded;
                this.processor.OnRequestModified -= this.Processor_OnRequestModify;
                this.processor.OnRequestRemoved -= this.Processor_OnRequestRemoved;
            }
            if (ShowPositionGroup)
            {
                Core.Instance.PositionRemoved -= this.Instance_PositionRemoved;
                Core.Instance.PositionAdded -= this.Instance_PositionAdded;
            }
        }

        /// <summary>
        /// Handles button cells on single rows. The place column places a paper request or closes a
        /// real position for its full quantity; the remove column cancels a paper request.
        /// </summary>
        protected virtual void PositionsTable_AfterButtonItem(TableItem item, int index)
        {
            // A disabled button (for example place on an unsupported request, see
            // InitializeRowEditingInfo) ignores the click.
            if (item.QuickTableRow.cells[index].QuickTableEditingInfo.IsDisabled)
            {
                return;
            }

            if (this.columnChecker.AnalyzeColumnId == index)
            {
            }
            else if (this.columnChecker.PlaceColumnId == index)
            {
                if (item is PaperPositionTableItem paperItem)
                {
                    this.PlacePaper(paperItem.Request);
                }
                else if (item is RealPositionTableItem realItem)
				{
                    // The close request goes out on a background task with CloseQuantity equal to
                    // the whole position quantity, tagged with the panel's sending source.
                    Task.Factory.StartNew(() =>
                    {
                        if (realItem.DataObject is Position position)
                        {
                            Core.Instance.ClosePosition(new ClosePositionRequestParameters()
                            {
                                Position = position,
                                CloseQuantity = position.Quantity,
                                SendingSource = OPTIONANALYTICS_PANEL_SENDING_SOURCE
                            });
                        }
                    });
				}
            }
            else if (this.columnChecker.RemoveColumnId == index)
            {
                if (item is PaperPositionTableItem removeItem)
                {
                    this.CancelPaper(removeItem.Request);
                }
            }
        }

        /// <summary>
        /// Positions the table after edit item.
        /// </summary>
        /// <param name="sender">The sender.</param>
        /// <param name="item">The item.</param>
        /// <param name="index">The index.</param>
        /// <param name="value">The value.</param>
        protected virtual void PositionsTable_AfterEditItem(object sender, TableItem item, int index, object value, int comboIndex)
        {
            // Applies an edited cell to the paper request behind the row and sends it to the
            // processor as a Replace; on a real row only the analyse checkbox is handled.
            if (item is PaperPositionTableItem paperItem)
            {
                if (this.columnChecker.StrikeColumnId == index)
                {
                    try
                    {
                        // The combo returns a SelectItem whose Value is the strike. The search
                        // looks for another leg of the same strategy with the same option type and
                        // expiration that already sits at the new strike.
                        double newStrikeValue = (double)((value as SelectItem).Value);
                        PaperModifyRequest currentOpsitSideRequest = this.processor.PaperManager.Requests.FirstOrDefault(r =>
                            r.StrategyId == paperItem.Request.StrategyId
                            && r.Symbol.StrikePrice == newStrikeValue
                            && r != paperItem.Request
                            && r.Symbol.OptionType == paperItem.Request.Symbol.OptionType
                            && r.Symbol.ExpirationDate == paperItem.Request.Symbol.ExpirationDate);

                        if (currentOpsitSideRequest != null)
                        {
                            // Merging adds this leg's signed quantity into the existing leg, e.g.
                            // an existing +2 plus this leg's -3 gives -1. The side of the merged
                            // leg is taken from the new sum.
                            currentOpsitSideRequest.Quantity += paperItem.Request.Quantity;
                            currentOpsitSideRequest.Side = OptionAnalyticsUtils.GetSideByQuantity(currentOpsitSideRequest.Quantity);
                            this.processor.ProcessPaper(currentOpsitSideRequest, ProcessPaperAction.Replace);

                            // The edited leg is zeroed and its side recomputed from 0, and it is
                            // still sent as a Replace, so the processor receives the emptied leg
                            // too.
                            paperItem.Request.Quantity = 0;
                            paperItem.Request.Side = OptionAnalyticsUtils.GetSideByQuantity(paperItem.Request.Quantity);
                            this.processor.ProcessPaper(paperItem.Request, ProcessPaperAction.Replace);
                        }
                        else 
                        {
                            // With no matching leg, the row moves to the contract at the new
                            // strike in the same series; if none has that strike, nothing changes.
                            var symbol = this.GetAllStrikesForSeries(paperItem.Request.Symbol, paperItem.Request.Symbol.OptionType).FirstOrDefault(s => s.StrikePrice == newStrikeValue);
                            if (symbol != null)
                            {
                                paperItem.ChangeSymbol(symbol);
                                this.processor.ProcessPaper(paperItem.Request, ProcessPaperAction.Replace);
                            }
                        }
                    }
                    catch (Exception e)
                    {
                        Core.Instance.Loggers.Log(e);
                    }
                }
                else if (this.columnChecker.SideColumnId == index)
                {
                    try
                    {
                        // Picking the side the request already has does nothing; a different side
                        // reverses the leg by negating its quantity.
                        if ((Side)(value as SelectItem).Value != paperItem.Request.Side)
                        {
                            this.ProcessRequestSideReverseHandler(paperItem.Request);
                            this.processor.ProcessPaper(paperItem.Request, ProcessPaperAction.Replace);
                        }
                    }
                    catch (Exception e)
                    {
                        Core.Instance.Loggers.Log(e);
                    }
                }

                // This starts a separate if chain, so it is checked after the strike and side
                // branches above.
                if (this.columnChecker.QuantityColumnId == index)
                {
                    // The side follows the sign of the entered quantity, through
                    // ProcessRequestUpdateQuantity.
                    this.ProcessRequestUpdateQuantity(paperItem.Request, Convert.ToDouble(value));
                    this.processor.ProcessPaper(paperItem.Request, ProcessPaperAction.Replace);
                }
                else if (this.columnChecker.OpenPriceColumnId == index)
                {
                    paperItem.Request.Price = Convert.ToDouble(value);
                    this.processor.ProcessPaper(paperItem.Request, ProcessPaperAction.Replace);
                }
                else if (this.columnChecker.OrderTypeColumnId == index)
                {
                    // A new order type resets the prices from the current quotes. Limit: buy takes
                    // the Ask and sell the Bid, trigger NaN. Stop: sell takes the Ask and buy the
                    // Bid as trigger, price NaN. StopLimit sets both. A missing symbol gives NaN.
                    // Example: Buy Limit with Ask 2.15 and Bid 2.10 gives Price 2.15.
                    paperItem.Request.OrderTypeId = value as string;
                    // When the id resolves to no order type, the prices are left as they were, but
                    // the request is still replaced.
                    if (paperItem.Request.OrderType != null)
                    {
                        switch (paperItem.Request.OrderType.Behavior)
                        {
                            case OrderTypeBehavior.Limit:
                                paperItem.Request.Price = (paperItem.Request.Side == Side.Buy
                                    ? paperItem.Request.Symbol?.Ask : paperItem.Request.Symbol?.Bid) ?? double.NaN;
                                paperItem.Request.TriggerPrice = double.NaN;
                                break;
                            case OrderTypeBehavior.Stop:
                                paperItem.Request.Price = double.NaN;
                                paperItem.Request.TriggerPrice = (paperItem.Request.Side == Side.Sell
                                    ? paperItem.Request.Symbol?.Ask : paperItem.Request.Symbol?.Bid) ?? double.NaN;
                                break;
                            case OrderTypeBehavior.StopLimit:
                                paperItem.Request.Price = (paperItem.Request.Side == Side.Buy
                                    ? paperItem.Request.Symbol?.Ask : paperItem.Request.Symbol?.Bid) ?? double.NaN;
                                paperItem.Request.TriggerPrice = (paperItem.Request.Side == Side.Sell
                                    ? paperItem.Request.Symbol?.Ask : paperItem.Request.Symbol?.Bid) ?? double.NaN;
                                break;
                            default:
                                paperItem.Request.Price = paperItem.Request.TriggerPrice = double.NaN;
                                break;
                        }
                    }
                    this.processor.ProcessPaper(paperItem.Request, ProcessPaperAction.Replace);
                }
                else if (this.columnChecker.TriggerPriceColumnId == index)
                {
                    paperItem.Request.TriggerPrice = Convert.ToDouble(value);
                    this.processor.ProcessPaper(paperItem.Request, ProcessPaperAction.Replace);
                }
                else if (this.columnChecker.AnalyzeColumnId == index)
                {
                    // The value comes from the checkbox editor and is unboxed as bool.
                    this.SetAnalyze(paperItem, (bool)value);
                }
            }
            else if (item is RealPositionTableItem realItem)
            {
                if (this.columnChecker.AnalyzeColumnId == index)
                {
                    this.SetAnalyze(realItem, (bool)value);
                }
            }
        }

        /// <summary>
        /// Group actions run inside try/catch so any exception is logged rather than thrown back
        /// into the table's event code.
        /// </summary>
        private void PositionsTable_AfterGroupRowButtonItem(TableGroupRow groupRow, int columnIndex)
        {
            try
            {
                this.ProcessGroupRowButtonItemHandler(groupRow, columnIndex);
            }
            catch (Exception e)
            {
                Core.Instance.Loggers.Log(e);
            }
        }

        /// <summary>
        /// Each group-row editor acts on all paper rows whose group column matches the group value:
        /// reverse sides, adjust quantities, toggle analysis, cancel or place.
        /// </summary>
        protected virtual void ProcessGroupRowButtonItemHandler(TableGroupRow groupRow, int columnIndex)
        {
            if (this.columnChecker.SideColumnId == columnIndex)
            {
                // Group Reverse flips every paper leg in the group in place and sends each leg to
                // the processor as a replace.
                List<PaperPositionTableItem> items = this.GetPapersByGroupID(groupRow.GroupValue);
                foreach (PaperPositionTableItem tableItem in items)
                {
                    this.ProcessRequestSideReverseHandler(tableItem.Request);
                    this.processor.ProcessPaper(tableItem.Request, ProcessPaperAction.Replace);
                }
                this.positionsTable.UpdateDisplayedRows();
            }
			else if (this.columnChecker.QuantityColumnId == columnIndex)
			{
                // Opens a small +/- menu. The plus item grows each nonzero quantity by one in its
                // own direction (+2→+3, −2→−3); the minus item shrinks it but stops at ±1 (+2→+1,
                // +1 stays). Zero stays zero in both. Requests are changed and redrawn here
                // without a ProcessPaper call.
                List<PaperPositionTableItem> items = this.GetPapersByGroupID(groupRow.GroupValue);
                NativeContextMenu contextMenu = new NativeContextMenu(Array.Empty<NativeMenuItem>());
                contextMenu.Items.Add(new NativeMenuItem()
                {
                    Text = loc._("+"),
                    Action = i =>
                    {
                        foreach (PaperPositionTableItem item in items)
                        {
                            if (item.Request.Quantity > 0)
                            {
                                ++item.Request.Quantity;
                            }
                            else if (item.Request.Quantity < 0)
                            {
                                --item.Request.Quantity;
                            }
                            item.OnUpdate();
                        }
                        this.positionsTable.UpdateDisplayedRows();
                    },
                    ClickType = NativeMenuClickType.Left
                });
                contextMenu.Items.Add(new NativeMenuItem()
                {
                    Text = loc._("-"),
                    Action = i =>
                    {
                        foreach (PaperPositionTableItem item in items)
                        {
                            if (item.Request.Quantity > 1)
                            {
                                --item.Request.Quantity;
                            }
                            else if (item.Request.Quantity < -1)
                            {
                                ++item.Request.Quantity;
                            }
                            item.OnUpdate();
                        }
                        this.positionsTable.UpdateDisplayedRows();
                    },
                    ClickType = NativeMenuClickType.Left
                });
                // The menu is placed 70 pixels above the mouse pointer.
                contextMenu.Position = new Point(this.Window.Mouse.Position.X, this.Window.Mouse.Position.Y - 70);
                this.ShowContextMenu(contextMenu);
            }
            else if (this.columnChecker.AnalyzeColumnId == columnIndex)
			{
                List<PaperPositionTableItem> items = this.GetPapersByGroupID(groupRow.GroupValue);

                // flag is true when any paper in the group is not analysed, so one click marks all
                // of them; only when all are analysed does it clear them all.
                var flag = items.Any(i => !i.Request.IsSelected);
                if (items?.Count > 0)
                {
                    foreach (var paper in items)
                    {
                        var row = this.positionsTable.FindRow(paper.Request.TestRealTableRowId);
                        if (row != null)
                        {
                            PaperPositionTableItem paperItem = row.item as PaperPositionTableItem;
                            if (paperItem != null)
							{
                                this.SetAnalyze(paperItem, flag);
                            }
                        }
                    }
                }
            }
            else if (this.columnChecker.RemoveColumnId == columnIndex)
            {
                // Cancels every paper in the group on one background task, one request after
                // another.
                List<PaperPositionTableItem> items = this.GetPapersByGroupID(groupRow.GroupValue);
                Task.Factory.StartNew(() => 
                { 
                    foreach (var paperItem in items)
                    {
                        this.processor?.CancelPaper(paperItem.Request);
                    }
                });
            }
            else if (this.columnChecker.PlaceColumnId == columnIndex)
            {
                List<PaperPositionTableItem> items = this.GetPapersByGroupID(groupRow.GroupValue);
                if (items != null)
                {
                    // Requests are ordered by the Side enum value before placing; each PlacePaper
                    // starts its own task, so the ordering fixes only the order in which the tasks
                    // are started.
                    foreach (PaperPositionTableItem tableItem in items.OrderBy(i => i.Request.Side))
                    {
                        this.PlacePaper(tableItem.Request);
                    }
                }
            }
        }

        /// <summary>
        /// Reverses a leg by negating its quantity, e.g. +3 becomes −3; the side is then derived
        /// from the new sign.
        /// </summary>
        protected virtual void ProcessRequestSideReverseHandler(PaperModifyRequest request)
        {
            request.Quantity = request.Quantity * -1;
            request.Side = OptionAnalyticsUtils.GetSideByQuantity(request.Quantity);
        }

        /// <summary>
        /// Quantity carries the direction; the side is always recomputed from its sign, so the two
        /// cannot disagree after an edit.
        /// </summary>
        protected virtual void ProcessRequestUpdateQuantity(PaperModifyRequest request, double value)
        {
            request.Quantity = Convert.ToDouble(value);
            request.Side = OptionAnalyticsUtils.GetSideByQuantity(request.Quantity);
        }

        /// <summary>
        /// Side, quantity, remove and analyse editors show only on groups other than the
        /// real-positions group that have at least two child rows. Place also needs at least one
        /// child whose place button is enabled. Other columns return true.
        /// </summary>
        protected virtual bool PositionsTable_AllowGroupRowEditingInfo(TableGroupRow groupRow, int columnIndex)
        {
            if (this.columnChecker.SideColumnId == columnIndex)
            {
                return groupRow.GroupValue != "#88888888 Real positions" && groupRow.ChildRows.Count > 1;
            }
			else if (this.columnChecker.QuantityColumnId == columnIndex)
			{
                return groupRow.GroupValue != "#88888888 Real positions" && groupRow.ChildRows.Count > 1;
			}
            else if (this.columnChecker.RemoveColumnId == columnIndex)
            {
                return groupRow.GroupValue != "#88888888 Real positions" && groupRow.ChildRows.Count > 1;
            }
            else if (this.columnChecker.AnalyzeColumnId == columnIndex)
            {
                return groupRow.GroupValue != "#88888888 Real positions" && groupRow.ChildRows.Count > 1;
            }
            else if (this.columnChecker.PlaceColumnId == columnIndex)
            {
                if (groupRow.ChildRows.Count < 2)
                {
                    return false;
                }

                if (groupRow.GroupValue == "#88888888 Real positions")
                {
                    return false;
                }

                // One placeable leg is enough to offer group placement.
                foreach (var row in groupRow.ChildRows)
                {
                    if (row.cells[this.columnChecker.PlaceColumnId].QuickTableEditingInfo != null
                        && !row.cells[this.columnChecker.PlaceColumnId].QuickTableEditingInfo.IsDisabled)
                    {
                        return true;
                    }
                }

                return false;
            }

            return true;
        }

        /// <summary>
        /// The two fixed group values map to localized captions and strategy ids map to the
        /// strategy's formatted name; any other value is shown as is. Processor must be set
        /// whenever a non-fixed group is formatted.
        /// </summary>
        private string PositionsTable_FormatGroup(string groupValue)
        {
            if (groupValue == "#99999999 Paper positions")
            {
                return this.localizedPaperGroupName;
            }
            else if (groupValue == "#88888888 Real positions")
            {
                return this.localizedRealGroupName;
            }
            else if (Processor.StrategyGroupsByIDs.ContainsKey(groupValue))
            {
                return Processor.StrategyGroupsByIDs[groupValue].FormattedGroupName;
            }

            return groupValue;
        }


        /// <summary>
        /// Formats the totals of the summed columns. Columns 10–12 are blank on the paper group and
        /// otherwise use the account currency or "N2". Columns 8 and 9 are filled only on the
        /// real-positions group, as a sum weighted by column 7. Columns 25–29 use the greek format.
        /// </summary>
        protected virtual string PositionsTable_TableFormatTotal(double value, int column, TableGroupRow groupRow)
        {
            switch (column)
            {
                case 10:
                case 11:
                case 12:
                    {
                        if (groupRow != null && groupRow.GroupValue == "#99999999 Paper positions")
                        {
                            return string.Empty;
                        }

                        if (this.CurrentAccount != null && this.CurrentAccount.AccountCurrency != null)
                        {
                            return this.CurrentAccount.AccountCurrency.FormatPriceWithCurrency(value);
                        }

                        return value.ToString("N2");
                    }

                case 8:
                    {
                        if (groupRow != null && groupRow.GroupValue == "#88888888 Real positions")
                        {
                            // Example: two rows with column 8 values 1.5 and 2.0 and column 7
                            // values 2 and −1 give 1.5×2 + 2.0×(−1) = 1.0, formatted with the
                            // first child's symbol.
                            double value2 = 0;
                            foreach (TableRow row in groupRow.ChildRows)
                            {
                                // Both cells are unboxed as double, so these columns must hold
                                // double values on the real rows.
                                value2 += (double)row.cells[8].Value * (double)row.cells[7].Value;
                            }
                            return groupRow.ChildRows[0].item.CurrentSymbol.FormatPrice(value2);
                        }
                        return string.Empty;
                    }

                case 9:
                    {
                        if (groupRow != null && groupRow.GroupValue == "#88888888 Real positions")
						{
                            double value2 = 0;
                            foreach (TableRow row in groupRow.ChildRows)
							{
                                value2 += (double)row.cells[9].Value * (double)row.cells[7].Value;
						    }
                            return groupRow.ChildRows[0].item.CurrentSymbol.FormatPrice(value2);
						}
						return string.Empty;
                    }

                case 25:
                case 26:
                case 27:
                case 28:
                case 29:
                    return OptionAnalyticsUtils.FormatGreek(value);
            }

            return value.ToString("N2");
        }


        /// <summary>
        /// Strike and side cells are turned into SelectItem values so the combo editors, built with
        /// SelectItem lists in InitializeRowEditingInfo, can match the current value; other cells
        /// pass through unchanged.
        /// </summary>
        private object PositionsTable_ProcessCellValueBeforeEdit(TableCell cell, TableRow row)
        {
            int cellIndex = row.cells.IndexOf(cell);
            if (cellIndex == -1) 
            {
                // A cell not found in the row keeps its raw value.
                return cell.Value;
            } 
            
            if (this.columnChecker.StrikeColumnId == cellIndex)
            {
                // Strike and side editors are attached only to paper rows, so the row item is read
                // as a paper item here.
                Symbol symb = (row.item as PaperPositionTableItem).Request.Symbol;
                return new SelectItem(symb.FormatPrice(symb.StrikePrice), symb.StrikePrice);
            }
            else if (this.columnChecker.SideColumnId == cellIndex)
            {
                Side side = (row.item as PaperPositionTableItem).Request.Side;
                return new SelectItem(string.Empty, side);
            }
            return cell.Value;
        }

        /// <summary>
        /// Captions for group editors: "REVERSE" for side, "+/-" for quantity and "PLACE" for
        /// place. The analyse checkbox is checked only when no paper in the group is unanalysed,
        /// which is also true for a group with no papers. Other columns get null.
        /// </summary>
        protected virtual object PositionsTable_GetValueForGroupRowEditingInfo(TableGroupRow groupRow, int columnIndex)
        {
            if (this.columnChecker.SideColumnId == columnIndex)
            {
                return loc._("reverse").ToUpper();
            }
			else if (this.columnChecker.QuantityColumnId == columnIndex)
			{
                return "+/-";
			}
            else if (this.columnChecker.PlaceColumnId == columnIndex)
            {
                return loc._("Place").ToUpper();
            }
            else if (this.columnChecker.AnalyzeColumnId == columnIndex)
            {
                return !GetPapersByGroupID(groupRow.GroupValue).Any(i => !i.Request.IsSelected);
            }

            return null;
        }

        private void AddUnderlierButtonItem_OnMouseClick(ToolBarRendererBaseItem obj)
        {
            // Does nothing until a processor is assigned.
            this.processor?.AddUnderlier();
        }

        private void AddStrategyButtonItem_OnMouseClick(ToolBarRendererBaseItem obj)
        {
            // The strategy screen receives a callback into this panel and the processor's active
            // symbol; when options are selected, their expiration dates are passed as PARAMETER,
            // one per selected series.
            PluginParameters parameters = new PluginParameters()
                .Add("CALLBACK", new Action<string, OptionAnalyticsStrategyBase, IEnumerable<DateTime>>(this.OnStrategySelected))
                .Add("SYMBOL", this.processor.ActiveSymbol);
            if (this.Processor.SelectedOptions.Count > 0)
            {
                parameters.Add("PARAMETER", this.Processor.SelectedOptions.Select((o => o.Key.ExpirationDate)));
            }

            // Marker ties the opened screen to this panel's ID.
            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin()
            {
                Name = "OptionAnalyticsStrategyScreen",
                Marker = this.ID,
                Parameters = parameters
            });
        }

        /// <summary>
        /// The callback runs AddOptionStrategy on a background task, off the thread that invokes
        /// it.
        /// </summary>
        private void OnStrategySelected(string strategyName, OptionAnalyticsStrategyBase strategy, IEnumerable<DateTime> selectedOptions)
        {
            Task.Factory.StartNew(() =>
            {
                this.processor?.AddOptionStrategy(strategyName, strategy, selectedOptions);
            });
        }

        private void OnRemovePaperMenuItem_Click()
        {
            // The selection is read now; the cancels run later on a background task.
            IList<PaperModifyRequest> selectedPapers = this.GetSelectedRequests();
            if (selectedPapers?.Count > 0)
            {
                Task.Run(() => 
                { 
                    foreach (var paper in selectedPapers)
                    {
                        this.processor?.CancelPaper(paper);
                    }
                });
            }
        }

        private void OnAnalysePaperMenuItem_Click()
        {
            // The new state is the opposite of the menu's Checked value, which was computed when
            // the menu opened: if all selected papers are analysed they are cleared, otherwise all
            // are set.
            IList<PaperModifyRequest> selectedPapers = this.GetSelectedRequests();
            if (selectedPapers != null && selectedPapers.Count > 0)
            {
                foreach (var paper in selectedPapers)
                {
                    // Rows are found through the request's TestRealTableRowId, which
                    // Processor_OnRequestAdded assigned.
                    var row = this.positionsTable.FindRow(paper.TestRealTableRowId);
                    if (row != null)
                    {
                        PaperPositionTableItem paperItem = row.item as PaperPositionTableItem;
                        if (paperItem != null)
                        {
                            this.SetAnalyze(paperItem, !this.analysePaperMenuItem.Checked);
                        }
                    }
                }
            }
        }

        private void OnRemoveStrategyMenuItem_Click()
        {
            // Several selected legs of one strategy give a single id, so each strategy is removed
            // once.
            List<string> selectedStrategyIDs = this.GetSelectedStrategyRequests().Select(r => r.StrategyId).Distinct().ToList();
            if (selectedStrategyIDs.Count > 0)
            {
                Task.Run(() =>
                {
                    foreach(var strategyID in selectedStrategyIDs)
                    {
                        this.Processor?.RemoveStrategy(strategyID);
                    }
                });
            }
        }

        private void OnClosePositionMenuItem_Click()
        {
            // SelectedItems is read on the background task, so it reflects the selection at the
            // time the task runs; each selected real position is closed in full.
            Task.Factory.StartNew(() =>
            {
                foreach (TableItem item in positionsTable.SelectedItems)
                {
                    if (item is RealPositionTableItem realItem)
                    {
                        if (realItem.DataObject is Position position)
                        {
                            Core.Instance.ClosePosition(new ClosePositionRequestParameters()
                            {
                                Position = position,
                                CloseQuantity = position.Quantity,
                                SendingSource = OPTIONANALYTICS_PANEL_SENDING_SOURCE
                            });
                        }
                    }
                }
            });
        }

        /// <summary>
        /// Needs at least one selected paper request. The name dialog opens with a default name and
        /// rejects empty names; on confirmation the requests captured at click time are grouped and
        /// the table is regrouped.
        /// </summary>
        private void OnCreateCustomStrategyMenuItem_Click()
        {
            IList<PaperModifyRequest> selectedRequests;
            if (this.positionsTable.SelectedItems.Count > 0)
            {
                selectedRequests = this.GetSelectedRequests();
                if (selectedRequests.Count <= 0)
                {
                    return;
                }

                Task.Run(() =>
                {
                    Application.Instance.SendCommand(new ApplicationCommandOpenPlugin()
                    {
                        Name = "RenamePlugin",
                        Marker = ID,
                        Parameters = new PluginParameters("PARAMETER", new Renamable() { AllowEmptyName = false, Name = "New group" })
                                    .Add("TITLE", "Create group")
                                    .Add("TEXT", "Name")
                                    .Add("CALLBACK", new Action<IRenamable>((IRenamable n) =>
                                    {
                                        this.Processor.CreateCustomStrategyGroup(n.Name, selectedRequests);
                                        this.positionsTable.Regroup();
                                    }))
                    });
                });
            }
        }

        private void OnExcludeFromStrategyMenuItem_Click()
        {
            IList<PaperModifyRequest> selectedStrategyPapers = this.GetSelectedStrategyRequests();
            if (selectedStrategyPapers.Count > 0)
            {
                // Only selected legs that belong to a strategy are passed.
                Task.Run(() => { this.processor?.ExcludeFromStrategy(selectedStrategyPapers); });
            }
        }

        private void OnUngroupStrategyMenuItem_Click()
        {
            // Distinct ids, so each strategy is ungrouped once however many of its legs are
            // selected.
            List<string> selectedStrategyIDs = this.GetSelectedStrategyRequests().Select(r => r.StrategyId).Distinct().ToList();
            if (selectedStrategyIDs.Count > 0)
            {
                Task.Run(() =>
                {
                    foreach (var strategyID in selectedStrategyIDs)
                    {
                        this.Processor?.UngroupStrategy(strategyID);
                    }
                });
            }
        }

        /// <summary>
        /// invertSide is passed straight to the processor; the calls in this panel use the default
        /// false.
        /// </summary>
        protected void PlacePaper(PaperModifyRequest request, bool invertSide = false)
        {
            Task.Factory.StartNew(() =>
            {
                this.processor?.PlacePaper(request, invertSide);
            });
        }

        private void PlacePaperButtonItem_OnMouseClick(ToolBarRendererBaseItem obj)
        {
            // All paper placement is left to the processor, on a background task.
            Task.Factory.StartNew(() =>
            {
                this.processor?.PlaceAllPapers();
            });
        }

        private void CancelPaper(PaperModifyRequest request)
        {
            Task.Factory.StartNew(() =>
            {
                this.processor?.CancelPaper(request);
            });
        }

        private void CancelPaperButtonItem_OnMouseClick(ToolBarRendererBaseItem obj)
        {
            Task.Factory.StartNew(() =>
            {
                this.processor?.CancelAllPaper();
            });
        }

        private void ClosePositionButtonItem_OnMouseClick(ToolBarRendererBaseItem obj)
        {
            // RowsArray is copied to a list first, so rows removed while positions close do not
            // change the collection being walked.
            Task.Factory.StartNew(() =>
            {
                foreach (TableRow row in positionsTable.RowsArray.ToList())
                {
                    if (row.item is RealPositionTableItem realItem)
                    {
                        if (realItem.DataObject is Position position)
                        {
                            Core.Instance.ClosePosition(new ClosePositionRequestParameters()
                            {
                                Position = position,
                                CloseQuantity = position.Quantity,
                                SendingSource = OPTIONANALYTICS_PANEL_SENDING_SOURCE
                            });
                        }
                    }
                }
            });
        }

        /// <summary>
        /// Requests that never got a row (empty TestRealTableRowId) are ignored.
        /// </summary>
        private void Processor_OnRequestRemoved(PaperModifyRequest obj)
        {
            if (string.IsNullOrEmpty(obj.TestRealTableRowId))
            {
                return;
            }

            this.positionsTable.RemoveItem(obj.TestRealTableRowId);

            this.UpdateButtonEnability();
        }

        /// <summary>
        /// Besides refreshing the data, the editors are rebuilt, because a new order type changes
        /// which price cells are editable and whether the place button is enabled.
        /// </summary>
        private void Processor_OnRequestModify(PaperModifyRequest obj)
        {
            if (string.IsNullOrEmpty(obj.TestRealTableRowId))
            {
                return;
            }

            TableRow row = this.positionsTable.FindRow(obj.TestRealTableRowId);
            if (row != null)
            {
                if (row.item is PaperPositionTableItem item)
                {
                    item.UpdateData(obj);
                    this.InitializeRowEditingInfo(row, obj);
                }
            }
        }

        /// <summary>
        /// The row id is stored on the request so later modify and remove events can find this row;
        /// editors are attached after the id is set, and the item subscribes last.
        /// </summary>
        private void Processor_OnRequestAdded(PaperModifyRequest obj)
        {
            PaperPositionTableItem item = this.CreatePaperPositionTableItem(obj);
            TableRow row = this.positionsTable.AddItem(item);
            obj.TestRealTableRowId = item.ItemId;

            this.InitializeRowEditingInfo(row, obj);

            item.Subscribe();
            this.UpdateButtonEnability();
        }

        /// <summary>
        /// Removes the row by the position's UniqueId, while the selection cache is keyed by Id;
        /// the cache entry is removed even when the position does not pass the filter.
        /// </summary>
        private void Instance_PositionRemoved(Position obj)
        {
            if (DataObjectFilter != null && DataObjectFilter(obj))
            {
                this.positionsTable.RemoveItem(obj.UniqueId);
                this.UpdateClosePositionButtonEnability();
            }

            // Uses processor without a null check, so this handler expects a processor to be set.
            if (this.processor.RealPositionsSelectedCache.Contains(obj.Id))
            {
                this.processor.RealPositionsSelectedCache.Remove(obj.Id);
            }
        }

        /// <summary>
        /// A matching new position gets a row, its editors and an entry in the selection cache, and
        /// the close button is enabled directly.
        /// </summary>
        private void Instance_PositionAdded(Position obj)
        {
            if (DataObjectFilter != null && DataObjectFilter(obj))
            {
                TableRow row = this.positionsTable.AddItem(this.CreateRealPositionTableItem(obj));
                if (row != null)
                {
                    this.InitializeRowEditingInfo(row, obj);
                }
                this.closePositionButtonItem.Enabled = true;
                this.processor?.RealPositionsSelectedCache?.Add(obj.Id);
                this.processor?.CallSelectedChanged();
            }
        }

        /// <summary>
        /// Paper requests behind the selected rows; selected real rows are skipped.
        /// </summary>
        protected IList<PaperModifyRequest> GetSelectedRequests()
        {
            return this.positionsTable.SelectedItems
                .Where(p => p is PaperPositionTableItem)
                .Select(p => (p as PaperPositionTableItem).Request)
                .ToList();
        }

        private IList<RealPositionTableItem> GetSelectedRealPositionsItems()
        {
            return this.positionsTable.SelectedItems
                .Where(p => p is RealPositionTableItem)
                .Select(p => p as RealPositionTableItem)
                .ToList();
        }

        /// <summary>
        /// Selected paper requests that belong to a strategy (non-null StrategyId).
        /// </summary>
        protected IList<PaperModifyRequest> GetSelectedStrategyRequests()
        {
            return this.GetSelectedRequests()
                .Where(r => r.StrategyId != null)
                .ToList();
        }

        /// <summary>
        /// Scans all rows and keeps paper rows whose group-column value, as text, equals the group
        /// value; real rows are never returned. An unknown group gives an empty list.
        /// </summary>
        private List<PaperPositionTableItem> GetPapersByGroupID(string groupID)
        {
            var paperItems = new List<PaperPositionTableItem>();
            foreach (TableRow row in this.positionsTable.RowsArray)
            {
                if (row.item is PaperPositionTableItem paper)
                {
                    if (paper.GetCellValue(this.columnChecker.GroupColumnId).Item1.ToString() == groupID)
                    {
                        paperItems.Add(paper);
                    }
                }
            }

            return paperItems;
        }

        /// <summary>
        /// Creates the button.
        /// </summary>
        /// <param name="buttonName">Name of the button.</param>
        /// <param name="style">The style.</param>
        /// <returns>ToolBarRendererButtonItem.</returns>
        private ToolBarRendererButtonItem CreateButton(string buttonName, ToolBarRendererBaseItemHorizontalAligment aligment,
            ToolBarRendererButtonItemColorStyle style = ToolBarRendererButtonItemColorStyle.Inactive)
        {
            // Buttons start disabled, 95×20 pixels, with the localized name in upper case.
            return new ToolBarRendererButtonItem
            {
                Width = 95,
                Height = 20,
                TextCorrectionY = -2,
                FontBrush = new SolidBrush(Color.FromArgb(186, 199, 215)),
                FontBrushDisabled = new SolidBrush(Color.FromArgb(83, 92, 101)),
                ContentType = ToolBarRendererButtonItemContentType.OnlyText,
                ColorStyle = style,
                Text = loc._(buttonName).ToUpper(),
                Padding = 5,
                HorizontalAligment = aligment,
                Enabled = false
            };
        }

        #endregion Public Methods

        #region Private Methods

        /// <summary>
        /// Nothing changes until a processor is set. Add-underlier is enabled only when there is no
        /// underlier request outside a strategy, a symbol is set and its state is not
        /// TradingDisabled. Place needs an analysed, supported request; cancel needs any request;
        /// add-strategy is then always on.
        /// </summary>
        private void UpdateButtonEnability()
        {
            if (processor == null)
            {
                return;
            }

            bool isAnyUnderlierExist = processor.PaperManager.Requests.Any(r => r.IsUnderlier && r.StrategyId == null);
            this.addUnderlierButtonItem.Enabled =
                !isAnyUnderlierExist
                && this.CurrentSymbol != null
                && !(this.CurrentSymbol.State == BusinessObjectState.TradingDisabled);
            this.placePaperButtonItem.Enabled =
                processor.PaperManager.Requests.Any(r => r.IsSelected && IsPaperRequestSupported(r));
            this.cancelPaperButtonItem.Enabled = processor.PaperManager.Requests.Any();
            this.addStrategyButtonItem.Enabled = true;
        }
        private void UpdateClosePositionButtonEnability()
        {
            // Enabled while any real position row remains.
            this.closePositionButtonItem.Enabled = this.positionsTable.RowsArray.Any(r => r.item is RealPositionTableItem);
        }

        /// <summary>
        /// A request is placeable when it has an order type id that the symbol allows for orders
        /// and the platform's trading check returns OK for the symbol and current account; an
        /// exception from the check counts as not allowed.
        /// </summary>
        private bool IsPaperRequestSupported(PaperModifyRequest request)
        {
            var allowedTrading = false;
            try
            {
                if (TradingOperations.IsAllowed(TradingOperation.PlaceOrder, new TradingOperationParameters
                {
                    Symbol = request.Symbol,
                    Account = this.CurrentAccount,
                }).Status == TradingOperationStatus.OK)
                {
                    allowedTrading = true;
                }
            }
            catch { }

            return !string.IsNullOrEmpty(request.OrderTypeId) && request.Symbol != null &&
                request.Symbol.GetAlowedOrderTypes(OrderTypeUsage.Order).Any(orderType => orderType.Id == request.OrderTypeId)
                && allowedTrading;
        }

        private IList<Symbol> GetAllStrikesForSeries(Symbol symb, OptionType optionType)
        {
            // Takes the first selected option series whose contract list contains the symbol, then
            // keeps the contracts of the requested option type sorted by ascending strike; null
            // when no series holds the symbol.
            var allStrikes = this.Processor.SelectedOptions.FirstOrDefault(exp => exp.Value.Contains(symb)).Value;
            if (allStrikes == null)
            {
                return null;
            }

            return allStrikes.Where(s => s.OptionType == optionType).OrderBy(s => s.StrikePrice).ToList();
        }

        /// <summary>
        /// Marks a paper leg for analysis. On selection the place button's disabled state is
        /// re-checked at column index 32; the row, processor listeners and toolbar are then
        /// refreshed.
        /// </summary>
        private void SetAnalyze(PaperPositionTableItem paperItem, bool value)
        {
            paperItem.Request.IsSelected = value;
            if (paperItem.Request.IsSelected)
            {
                paperItem.QuickTableRow.cells[32].QuickTableEditingInfo.IsDisabled = !IsPaperRequestSupported(paperItem.Request);
            }
            paperItem.OnUpdate();
            this.positionsTable.UpdateDisplayedRows();
            this.processor?.CallSelectedChanged();
            this.UpdateButtonEnability();
        }

        /// <summary>
        /// Keeps RealPositionsSelectedCache in step with the checkbox; the Contains checks stop
        /// duplicate adds and skip removing an absent id.
        /// </summary>
        private void SetAnalyze(RealPositionTableItem realItem, bool value)
        {
            realItem.IsSelected = value;
            if (realItem.IsSelected)
            {
                if (!processor.RealPositionsSelectedCache.Contains(realItem.PositionId))
                {
                    processor.RealPositionsSelectedCache.Add(realItem.PositionId);
                }
            }
            else if (processor.RealPositionsSelectedCache.Contains(realItem.PositionId))
            {
                processor.RealPositionsSelectedCache.Remove(realItem.PositionId);
            }
            realItem.OnUpdate();
            this.positionsTable.UpdateDisplayedRows();
            this.processor?.CallSelectedChanged();
            this.UpdateButtonEnability();
        }

        /// <summary>
        /// Overridable factories, so derived panels can supply their own row item types.
        /// </summary>
        internal virtual PaperPositionTableItem CreatePaperPositionTableItem(PaperModifyRequest request)
        => new PaperPositionTableItem(request);

        internal virtual TableItem CreateRealPositionTableItem(Position position)
        => new RealPositionTableItem(position); 

        /// <summary>
        /// Attaches editors to a paper row for each column the checker reports. Price editors step
        /// by minPrice: the symbol's own tick for an underlier request, the underlier's tick for an
        /// option, and 1 otherwise. Example: an option whose underlier tick is 0.01 gets price
        /// steps of 0.01.
        /// </summary>
        protected virtual void InitializeRowEditingInfo(TableRow r, PaperModifyRequest obj)
        {
            double minPrice = 1;
            if (obj.IsUnderlier)
            {
                minPrice = obj.Symbol.TickSize;
            }
            else if (obj.Symbol.Underlier != null)
            {
                minPrice = obj.Symbol.Underlier.TickSize;
            }
            var behavior = obj.OrderType?.Behavior;

            if (columnChecker.HasStrikeColumn)
            {
                try
                {
                    // The strike combo lists the strikes of the same series and type and
                    // preselects the current strike; when the series is not found, the cell gets
                    // no strike editor.
                    var allStrikes = this.GetAllStrikesForSeries(obj.Symbol, obj.Symbol.OptionType);
                    var editorItems = new List<SelectItem>();
                    if (allStrikes != null)
                    {
                        for (int i = 0; i < allStrikes.Count; i++)
                        {
                            editorItems.Add(new SelectItem(allStrikes[i].FormatPrice(allStrikes[i].StrikePrice), allStrikes[i].StrikePrice));
                        }
                        r.cells[this.columnChecker.StrikeColumnId].ReadOnly = false;
                        r.cells[this.columnChecker.StrikeColumnId].QuickTableEditingInfo = new TableEditingInfo()
                        {
                            ControlType = ControlType.ComboBox,
                            Settings = new SettingItemSelectorLocalized("", editorItems.FirstOrDefault(s => (double)s.Value == obj.Symbol.StrikePrice), editorItems)
                        };
                    }
                }
                catch (Exception e)
                {
                    Core.Instance.Loggers.Log(e);
                }
            }

            if (columnChecker.HasSideColumn)
            {
                try
                {
                    // Side choices are Buy and Sell, preselected from the request's side.
                    var editorItems = new List<SelectItem>();
                    editorItems.Add(new SelectItem(loc._("Buy"), Side.Buy));
                    editorItems.Add(new SelectItem(loc._("Sell"), Side.Sell));
                    r.cells[this.columnChecker.SideColumnId].ReadOnly = false;
                    r.cells[this.columnChecker.SideColumnId].QuickTableEditingInfo = new TableEditingInfo()
                    {
                        ControlType = ControlType.ComboBox,
                        Settings = new SettingItemSelectorLocalized("", editorItems.FirstOrDefault(s => (Side)s.Value == obj.Side), editorItems)
                    };
                }
                catch (Exception e)
                {
                    Core.Instance.Loggers.Log(e);
                }
            }

            // Quantity steps by the symbol's MinLot, with matching decimal places.
            if (columnChecker.HasQuantityColumn)
            {
                r.cells[this.columnChecker.QuantityColumnId].ReadOnly = false;
                r.cells[this.columnChecker.QuantityColumnId].QuickTableEditingInfo = new TableEditingInfo
                {
                    ControlType = ControlType.ComboBox,
                    Settings = new SettingItemDouble("", 0, 0) { Increment = obj.Symbol.MinLot, DecimalPlaces = CoreMath.GetValuePrecision((decimal)obj.Symbol.MinLot), UseTradingNumeric = true }
                };
            }

            if (columnChecker.HasOpenPriceColumn)
            {
                // Open price is editable only for Limit and StopLimit; with no order type
                // (behavior null) it is read-only.
                r.cells[this.columnChecker.OpenPriceColumnId].ReadOnly = behavior != OrderTypeBehavior.Limit
                    && behavior != OrderTypeBehavior.StopLimit;
                r.cells[this.columnChecker.OpenPriceColumnId].QuickTableEditingInfo = new TableEditingInfo
                {
                    ControlType = ControlType.ComboBox,
                    Settings = new SettingItemDouble("", 0, 0) { Increment = minPrice, DecimalPlaces = CoreMath.GetValuePrecision((decimal)minPrice), UseTradingNumeric = true, Minimum =0 }
                };
            }

            if (columnChecker.HasOrderTypeColumn)
            {
                // Offers the ids of the order types the symbol allows for orders; the edit handler
                // stores the chosen id as the request's OrderTypeId.
                r.cells[this.columnChecker.OrderTypeColumnId].ReadOnly = false;
                r.cells[this.columnChecker.OrderTypeColumnId].QuickTableEditingInfo = new TableEditingInfo
                {
                    ControlType = ControlType.ComboBox,
                    Settings = new SettingItemSelector("", null, obj.Symbol.GetAlowedOrderTypes(OrderTypeUsage.Order).Select(x => x.Id))
                };
            }

            if (columnChecker.HasTriggerPriceColumn)
            {
                // Trigger price is editable only for Stop and StopLimit.
                r.cells[this.columnChecker.TriggerPriceColumnId].ReadOnly = behavior != OrderTypeBehavior.Stop
                    && behavior != OrderTypeBehavior.StopLimit;
                r.cells[this.columnChecker.TriggerPriceColumnId].QuickTableEditingInfo = new TableEditingInfo
                {
                    ControlType = ControlType.ComboBox,
                    Settings = new SettingItemDouble("", 0, 0) { Increment = minPrice, DecimalPlaces = CoreMath.GetValuePrecision((decimal)minPrice), UseTradingNumeric = true, Minimum = 0 }
                };
            }

            if (columnChecker.HasAnalyzeColumn)
            {
                r.cells[this.columnChecker.AnalyzeColumnId].ReadOnly = false;
                r.cells[this.columnChecker.AnalyzeColumnId].QuickTableEditingInfo = new TableEditingInfo
                {
                    ControlType = ControlType.CheckBox
                };
            }

            if (columnChecker.HasPlaceColumn)
            {
                r.cells[this.columnChecker.PlaceColumnId].ReadOnly = false;
                // Disabled when the request is not placeable, which makes
                // PositionsTable_AfterButtonItem ignore the click and affects whether the group
                // place button appears.
                r.cells[this.columnChecker.PlaceColumnId].QuickTableEditingInfo = new TableEditingInfo
                {
                    ControlType = ControlType.Button,
                    IsDisabled = !IsPaperRequestSupported(obj)
                };
            }

            if (columnChecker.HasRemoveColumn)
            {
                r.cells[this.columnChecker.RemoveColumnId].ReadOnly = false;
                r.cells[this.columnChecker.RemoveColumnId].QuickTableEditingInfo = new TableEditingInfo
                {
                    OnlyImageForButton = true,
                    ButtonGlyph = "\ue907",
                    ControlType = ControlType.Button
                };
            }
        }

        /// <summary>
        /// Real rows get only a place button, at fixed column index 32, and the analyse checkbox;
        /// their other cells keep the table's defaults.
        /// </summary>
        private void InitializeRowEditingInfo(TableRow r, Position obj)
        {
            const int PLACE_COL_INDEX = 32;

            if (columnChecker.HasPlaceColumn)
            {
                r.cells[PLACE_COL_INDEX].ReadOnly = false;
                r.cells[PLACE_COL_INDEX].QuickTableEditingInfo = new TableEditingInfo
                {
                    ControlType = ControlType.Button
                };
            }

            if (columnChecker.HasAnalyzeColumn)
            {
                r.cells[columnChecker.AnalyzeColumnId].ReadOnly = false;
                r.cells[columnChecker.AnalyzeColumnId].QuickTableEditingInfo = new TableEditingInfo
                {
                    ControlType = ControlType.CheckBox
                };
            }
        }

        /// <summary>
        /// Turns on summed totals for columns 8–12 and 25–29, which PositionsTable_TableFormatTotal
        /// formats, and defines group-row editors at indexes 6, 7, 31, 32 and 33. Columns 31–33 are
        /// excluded from filtering and sorting.
        /// </summary>
        protected virtual void InitializeTableColumns()
        {
            this.positionsTable.Initialize();
            this.positionsTable.columns[9].ShowTotal = true;
            this.positionsTable.columns[8].ShowTotal = true;
            this.positionsTable.columns[25].ShowTotal = true;
            this.positionsTable.columns[26].ShowTotal = true;
            this.positionsTable.columns[27].ShowTotal = true;
            this.positionsTable.columns[28].ShowTotal = true;
            this.positionsTable.columns[29].ShowTotal = true;
            this.positionsTable.columns[10].ShowTotal = true;
            this.positionsTable.columns[11].ShowTotal = true;
            this.positionsTable.columns[12].ShowTotal = true;

            this.positionsTable.columns[9].TotalType = AdvancedDataGridViewTextBoxColumnTotalType.Sum;
            this.positionsTable.columns[8].TotalType = AdvancedDataGridViewTextBoxColumnTotalType.Sum;
            this.positionsTable.columns[25].TotalType = AdvancedDataGridViewTextBoxColumnTotalType.Sum;
            this.positionsTable.columns[26].TotalType = AdvancedDataGridViewTextBoxColumnTotalType.Sum;
            this.positionsTable.columns[27].TotalType = AdvancedDataGridViewTextBoxColumnTotalType.Sum;
            this.positionsTable.columns[28].TotalType = AdvancedDataGridViewTextBoxColumnTotalType.Sum;
            this.positionsTable.columns[29].TotalType = AdvancedDataGridViewTextBoxColumnTotalType.Sum;
            this.positionsTable.columns[10].TotalType = AdvancedDataGridViewTextBoxColumnTotalType.Sum;
            this.positionsTable.columns[11].TotalType = AdvancedDataGridViewTextBoxColumnTotalType.Sum;
            this.positionsTable.columns[12].TotalType = AdvancedDataGridViewTextBoxColumnTotalType.Sum;

            this.positionsTable.GroupRowCellsEditingInfo[6] = new TableEditingInfo
            {
                ControlType = ControlType.Button
            };
            this.positionsTable.GroupRowCellsEditingInfo[7] = new TableEditingInfo
            {
                ControlType = ControlType.Button
            };
            this.positionsTable.GroupRowCellsEditingInfo[31] = new TableEditingInfo
            {
                ControlType = ControlType.CheckBox
            };
            this.positionsTable.GroupRowCellsEditingInfo[32] = new TableEditingInfo
            {
                ControlType = ControlType.Button
            };
            this.positionsTable.GroupRowCellsEditingInfo[33] = new TableEditingInfo
            {
                OnlyImageForButton = true,
                ButtonGlyph = "\ue907",
                ControlType = ControlType.Button
            };

            this.positionsTable.columns[31].AllowFiltering = false;
            this.positionsTable.columns[32].AllowFiltering = false;
            this.positionsTable.columns[33].AllowFiltering = false;

            this.positionsTable.columns[31].UseSorting = false;
            this.positionsTable.columns[32].UseSorting = false;
            this.positionsTable.columns[33].UseSorting = false;

            this.positionsTable.columns[32].ContentAlignment = DataGridViewContentAlignment.MiddleCenter;
        }

        /// <summary>
        /// Tables the settings context menu click.
        /// </summary>
        private void Table_OnSettingsContextMenuClick()
        {
            // Panel settings open only when the plugin allows settings.
            if (this.PluginInfo.AllowSettings)
            {
                this.ShowPanelSettings("View", null);
            }
        }

        #endregion Private Methods
    }
}
