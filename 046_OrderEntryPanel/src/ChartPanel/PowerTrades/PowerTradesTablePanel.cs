/*
 * Shows power-trade areas as rows of one table and market depth levels in a second table, with
 * both tables in a single plug-in window. Rows are added, removed or selected when other plug-ins
 * raise the "VolumeAreaAdded", "OnClear" and "VolumeAreaSelected" events. A user selection is sent
 * back out as "OnRowSelected", except while the panel is selecting rows itself. The market depth
 * table is rebuilt from the data provider's containers and refreshed after each calculation. The
 * view mode and the window's visibility decide which table shows and how the three grid rows are
 * shared, and the settings property saves and restores both tables' settings and their height
 * ratio.
 */
namespace ChartPanel.PowerTrades
{
    // using ChartPanel.MarketDepth; (no such namespace in the repository; nothing of it is used here)
    using System;
    using System.Collections.Generic;
    using System.Drawing;
    using System.Linq;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Utils;
    using TradingPlatform.PresentationLayer.Plugins;
    using TradingPlatform.PresentationLayer.Renderers;
    using TradingPlatform.PresentationLayer.Renderers.Chart.DomSurface;
    using TradingPlatform.PresentationLayer.Renderers.Chart.VolumeAnalysisRenderers.PowerTrades;
    using TradingPlatform.PresentationLayer.Renderers.Table;

    /// <inheritdoc cref="ChartPanel.PowerTrades.IPowerTradesPlugin"/>
    public partial class PowerTradesTablePanel : TablePlugin, IEmbeddedChartPlugin, IPowerTradesPlugin
    {
        /// <summary>
        /// Fallback ratio for the first grid row's height, used when no saved ratio exists or the
        /// saved one is NaN or zero.
        /// </summary>
        private const double VKOEF_SPLITTER_DEFAULT = 1;

        /// <summary>
        /// Indicator that disables raising <c>OnRowSelected</c> event inside <see cref="OnVolumeAreaSelected"/> event.
        /// </summary>
        private bool suspendEvents;

        /// <summary>
        /// Placed in grid row 1, between the power trades table in row 0 and the market depth table
        /// in row 2, and shown only when both tables are visible.
        /// </summary>
        private INativeControl horizontalSplitter;
        /// <summary>
        /// Source of the level count, ask/bid colours and change events for the market depth table;
        /// it is set through MarketDepthSettings so that its event handlers move with it.
        /// </summary>
        private IMarketDepthPanelSettingsSet marketDepthSettings;
        /// <summary>
        /// Supplies the view mode that decides which of the two tables is visible.
        /// </summary>
        private IPowerTradesRendererSettingsSet powerTradesSettings;
        private IFormattedValueProvider formattedValueProvider;
        /// <summary>
        /// Shared by every market depth row; it carries the symbol, the value formatter and the
        /// latest maximum ask/bid size.
        /// </summary>
        private CommonMDSetting commonCellSettings;
        /// <summary>
        /// Shared by every power trades row; it carries the symbol, the value formatter and the
        /// time zone.
        /// </summary>
        private CommonPTSetting commonPTSettings;
        /// <summary>
        /// Produces the depth containers that MarketDeptDataProvider_OnLevel2CountChanged turns
        /// into rows. Its IsActive flag follows the market depth table's visibility.
        /// </summary>
        private MarketDepthDataProvider marketDeptDataProvider;
        private Table marketDepthTable;
        /// <summary>
        /// Static, so a single dictionary keyed by symbol is shared by every instance of the panel.
        /// </summary>
        private static Dictionary<Symbol, IList<SettingItem>> settingsForSymbolCache = new Dictionary<Symbol, IList<SettingItem>>();
        /// <summary>
        /// Last value received through the "OnVisibilityChanged" event. Hidden tables stay hidden
        /// while this is false, whatever the view mode says.
        /// </summary>
        private bool isPluginVisible;
        private Symbol symbol;
        private TradingPlatform.BusinessLayer.TimeZone timeZone;

        /// <inheritdoc cref="IPlugin.GetInfo"/>
        public static PluginInfo GetInfo()
        {
            // Starts from the standard panel window parameters and keeps the window out of the
            // taskbar.
            var nativeWindowParameters = NativeWindowParameters.Panel;
            nativeWindowParameters.BrowserUsageType = BrowserUsageType.Unauthorized;
            nativeWindowParameters.ShowInTaskbar = false;
            // The SupportedEvents names must match the strings used when the panel subscribes and
            // unsubscribes. The nameof entries resolve to "OnClear" and "OnVisibilityChanged".
            return new PluginInfo()
            {
                Name = "PowerTradesTablePanel",
                Title = "Power trades table panel",
                WindowParameters = nativeWindowParameters,
                FolderName = "ChartPanel",
                SupportedEvents = new[] { "VolumeAreaAdded", "VolumeAreaSelected", nameof(OnClear), "OnRowSelected", nameof(OnVisibilityChanged) }
            };
        }

        public IMarketDepthPanelSettingsSet MarketDepthSettings
        {
            get => this.marketDepthSettings;
            set
            {
                // The handlers are detached from the old set before the field is replaced.
                // Otherwise the old set would keep calling this panel.
                this.UnsubscribeGeneralSettingsSet();
                this.marketDepthSettings = value;
                // Subscribing also applies the visibility, the colours and the level count from
                // the new set at once.
                this.SubscribeGeneralSettingsSet(this.MarketDepthSettings);
            }
        }

        public IPowerTradesRendererSettingsSet PowerTradesSettings
        {
            get => this.powerTradesSettings;
            set
            {
                // The handler is moved from the old settings object to the new one. Assigning
                // null, as Dispose does, only detaches it.
                if (this.powerTradesSettings != null)
                    this.powerTradesSettings.OnViewModeChanged -= this.PowerTradesSettings_OnViewModeChanged;

                this.powerTradesSettings = value;

                if (this.powerTradesSettings != null)
                    this.powerTradesSettings.OnViewModeChanged += this.PowerTradesSettings_OnViewModeChanged;
            }
        }

        public IFormattedValueProvider FormattedValueProvider
        {
            get => this.formattedValueProvider;
            set
            {
                if (this.formattedValueProvider != null)
                    this.formattedValueProvider.OnSettingsUpdated -= this.On_FormattedValueProviderSettingsUpdated;

                this.formattedValueProvider = value;
                // The provider is also pushed into both shared cell-settings objects so that
                // existing rows format with it.
                this.commonCellSettings.FormattedValueProvider = value;
                this.commonPTSettings.FormattedValueProvider = value;

                if (this.formattedValueProvider != null)
                    this.formattedValueProvider.OnSettingsUpdated += this.On_FormattedValueProviderSettingsUpdated;
            }
        }

        /// <summary>
        /// Specifies whether plug-in window is visible.
        /// </summary>
        private bool IsPluginVisible
        {
            get => this.isPluginVisible;

            set
            {
                this.isPluginVisible = value;
                // Every change, even to the same value, recalculates visibility and layout for
                // both tables.
                this.UpdatePanelState();
            }
        }

        /// <inheritdoc />
        protected override TableItem AssociatedTableItem => new PowerTradesTableItem();

        public static Dictionary<Symbol, IList<SettingItem>> SettingsForSymbolCache
        {
            get => settingsForSymbolCache;
            set => settingsForSymbolCache = value;
        }

        /// <inheritdoc />
        public override Symbol CurrentSymbol
        {
            get => this.symbol;
            set
            {
                this.symbol = value;
                // The symbol is stored first and then passed to each helper that already exists,
                // so the setter can run before they are created.
                if (this.marketDeptDataProvider != null)
                {
                    this.marketDeptDataProvider.CurrentSymbol = value;
                }
                if (this.commonCellSettings != null)
                {
                    this.commonCellSettings.Symbol = value;
                }
                if (this.commonPTSettings != null)
                    this.commonPTSettings.Symbol = value;
            }
        }

        /// <inheritdoc/>
        protected override void Table_OnDoDragDrop(object[] obj)
        {
            // Do nothing.
        }

        private void MarketDepthTable_OnSettingsContextMenuClick()
        {
            // The context menu opens the settings screen on the "View" group.
            this.ShowMarketDepthSettingsScreen("View");
        }

        public override void Populate(PluginParameters args = null)
        {
            // Population is skipped unless the plug-in is Active or its window is shown.
            if (this.PluginState != PluginState.Active && this.PluginState != PluginState.WindowShown)
                return;

            base.Populate(args);

            // Depth data is requested only while the window is visible and a market depth settings
            // set is attached.
            if (this.IsPluginVisible && this.MarketDepthSettings != null)
                this.PopulateMarketDepth();
        }

        /// <inheritdoc/>
        public override void Localize()
        {
            base.Localize();
            if (this.table != null)
            {
                // These texts appear when the power trades table has no rows.
                this.table.NoDataMessage = loc._("No data to show");
                this.table.NoDataComment = loc._("Please change the Power Trades settings");
            }
        }

        /// <inheritdoc />
        public override void OnThemeChanged()
        {
            if (this.table != null)
            {
                // The rows are copied with ToList before recolouring. Buy and sell colours come
                // from the currently selected theme.
                foreach (var row in this.table.RowsArray.ToList())
                    UpdatePowerTradesTableRowColor(row);
            }
            // Ask and bid histogram colours are reapplied to the depth rows as well.
            this.ApplyMarketDepthVisualSettings();
            base.OnThemeChanged();
        }

        /// <inheritdoc/>
        protected override void OnLayoutUpdated()
        {
            base.OnLayoutUpdated();
            // Without market depth settings the three-row arrangement below is not applied.
            if (this.MarketDepthSettings == null)
                return;
            if (this.horizontalSplitter != null)
            {
                this.horizontalSplitter.Layout.Row = 1;
                this.horizontalSplitter.Layout.RowSpan = 1;
                this.horizontalSplitter.Layout.Margin = this.NonClientMargin;

                if (this.marketDepthTable != null)
                {
                    // The splitter shows only when both tables are visible.
                    this.horizontalSplitter.Layout.Visible = this.MarketDepthVisible && this.TableResultVisible;
                }
            }

            if (this.table != null && this.TableResultVisible)
            {
                this.table.Layout.Row = 0;
                // When only the power trades table shows, it spans all three rows (0 to 2).
                this.table.Layout.RowSpan = this.MarketDepthVisible ? 1 : 3;
                this.table.Layout.Margin = this.NonClientMargin;
            }

            if (this.marketDepthTable != null && this.MarketDepthVisible)
            {
                // When both tables show, the depth table takes row 2 below the splitter. When it
                // shows alone, it spans rows 0 to 2.
                this.marketDepthTable.Layout.Row = this.TableResultVisible ? 2 : 0;
                this.marketDepthTable.Layout.RowSpan = this.TableResultVisible ? 1 : 3;
                this.marketDepthTable.Layout.Margin = this.NonClientMargin;
            }
        }

        /// <inheritdoc/>
        public override void Dispose()
        {
            // These are the four event subscriptions this panel owns. "OnRowSelected" is raised,
            // not received, so it is not listed here.
            base.UnSubscribeEvent("VolumeAreaAdded", this.OnVolumeAreaAdded);
            base.UnSubscribeEvent("VolumeAreaSelected", this.OnVolumeAreaSelected);
            base.UnSubscribeEvent(nameof(this.OnClear), this.OnClear);
            base.UnSubscribeEvent(nameof(this.OnVisibilityChanged), this.OnVisibilityChanged);

            this.UnsubscribeGeneralSettingsSet();
            // Setting the property to null also detaches the view-mode handler.
            this.PowerTradesSettings = null;
            this.marketDeptDataProvider?.Dispose();

            if (this.marketDepthTable != null)
            {
                this.marketDepthTable.Dispose();
                this.marketDepthTable = null;
            }

            if (this.powerTradesSettings != null)
            {
                this.powerTradesSettings.OnViewModeChanged -= this.PowerTradesSettings_OnViewModeChanged;
            }

            if (this.formattedValueProvider != null)
                this.formattedValueProvider.OnSettingsUpdated -= this.On_FormattedValueProviderSettingsUpdated;

            base.Dispose();
        }

        private void ReinitializeGridStructure(double vKoef = VKOEF_SPLITTER_DEFAULT)
        {
            // IsNanOrDefault catches both NaN and 0, so a zero-height ratio never collapses the
            // first row.
            if (vKoef.IsNanOrDefault())
                vKoef = VKOEF_SPLITTER_DEFAULT;
            var defaultStep = 100;
            // Builds rows 0, 1 and 2 with heights of 100×vKoef, 100 and 100. For example, vKoef
            // 1.5 gives row 0 a height of 150 against 100 for row 2, which restores a saved 3:2
            // split between the two tables.
            this.Window.ReinitializeGridStructure(new NativeGridDefinition()
            {
                Rows = new List<NativeGridItemDefinitionDefinition>()
                {
                    new NativeGridItemDefinitionDefinition(false, (int)(defaultStep * vKoef)),
                    new NativeGridItemDefinitionDefinition(true, defaultStep),
                    new NativeGridItemDefinitionDefinition(false, defaultStep)
                },
                Columns = new List<NativeGridItemDefinitionDefinition>()
                {
                    new NativeGridItemDefinitionDefinition(false, defaultStep)
                }
            });
        }

        private void PopulateMarketDepth()
        {
            // Asks the provider for as many levels as the current settings specify.
            this.marketDeptDataProvider?.Populate(this.MarketDepthSettings.Level2LevelsCount);
        }

        public override void OnAsyncTimer()
        {
            // The depth provider gets the timer tick before the base table does.
            this.marketDeptDataProvider?.OnAsyncTimer();
            base.OnAsyncTimer();
        }

        /// <summary>
        /// Occurs when selected item has been changed.
        /// </summary>
        /// <param name="sender">Event sender.</param>
        /// <param name="e">Event arguments.</param>
        private void Table_SelectionChanged(object sender, EventArgs e)
        {
            // If anything other than exactly one power trades row is selected, a default time and
            // an id of -1 are sent.
            var time = default(DateTime);
            var id = -1;

            if (this.table.SelectedItems.Count == 1 && this.table.SelectedItems.FirstOrDefault() is PowerTradesTableItem item)
            {
                time = item.Area.Data.LeftTime;
                id = item.Area.IndexSet;
            }

            // suspendEvents is true only while OnVolumeAreaSelected changes the selection, so
            // selections driven from outside are not echoed back.
            if (!this.suspendEvents)
                RizeEvent("OnRowSelected", time, id);
        }

        /// <summary>
        /// My clear the specified plugin. Fires when power trade rendered has been cleared.
        /// </summary>
        /// <param name="plugin">Source plugin that created event.</param>
        /// <param name="args">Event arguments.</param>
        private void OnClear(IPlugin plugin, object[] args)
        {
            // Missing or empty arguments are ignored.
            if (args == null || args.Length == 0)
                return;

            if (args[0] is int indexOfSet)
            {
                // A negative set index clears every row. Otherwise only rows whose area belongs to
                // that set are removed; for example, an index of 2 removes the rows with IndexSet
                // 2.
                if (indexOfSet < 0)
                    this.table.ClearAll();
                else
                    this.table.RemoveTableItems<PowerTradesTableItem>(i => i.Area.IndexSet == indexOfSet);
            }
        }

        /// <summary>
        /// My volume area added. Fires when new power trade item created.
        /// </summary>
        /// <param name="plugin">Source plugin that created event.</param>
        /// <param name="args">Event arguments.</param>
        private void OnVolumeAreaAdded(IPlugin plugin, object[] args)
        {
            if (args == null || args.Length == 0)
                return;

            if (args[0] is PowerTradesArea area)
            {
                // Each new row shares commonPTSettings and is coloured as soon as it is added.
                var row = this.table.AddItem(new PowerTradesTableItem(area, this.commonPTSettings));
                UpdatePowerTradesTableRowColor(row);
            }
        }

        /// <summary>
        /// Volume area selected. Fires when needed power trade row has been selected.
        /// </summary>
        /// <param name="plugin">Source plugin that created event.</param>
        /// <param name="args">Event arguments.</param>
        private void OnVolumeAreaSelected(IPlugin plugin, object[] args)
        {
            if (args == null || args.Length == 0)
                return;

            // A default DateTime means deselect. Any other value selects every row whose area
            // starts at exactly that left time.
            if (args[0] is DateTime leftTime)
            {
                // The list is a snapshot of the rows. In the deselect case the selection is
                // cleared once for each row.
                foreach (var row in this.table.RowsArray.ToList())
                    if (leftTime == default)
                    {
                        // The flag is set around ClearSelection so that Table_SelectionChanged
                        // raises no "OnRowSelected" event.
                        this.suspendEvents = true;
                        this.table.ClearSelection();
                        this.suspendEvents = false;
                    }
                    else
                    {
                        if (row.item is PowerTradesTableItem item)
                        {
                            var itemLeftTime = item.Area.Data.LeftTime;
                            if (itemLeftTime.Equals(leftTime))
                            {
                                this.suspendEvents = true;
                                // The matching row is also scrolled into view, and the flag keeps
                                // this selection from being reported back.
                                this.table.SelectRow(item.ItemId);
                                table.EnsureVisibleRow(row);
                                this.suspendEvents = false;
                            }
                        }
                    }
            }
        }

        /// <summary>
        /// Occurs when visibilityChanged
        /// </summary>
        /// <param name="plugin">Source plugin that created event.</param>
        /// <param name="args">Event arguments.</param>
        private void OnVisibilityChanged(IPlugin plugin, object[] args)
        {
            if (args == null || args.Length == 0)
                return;
            // Arguments that are not a bool leave the visibility unchanged.
            if (args[0] is bool visible)
                this.IsPluginVisible = visible;
        }

        /// <summary>
        /// Occurs when market depth data provider level2 count changed.
        /// </summary>
        private void MarketDeptDataProvider_OnLevel2CountChanged()
        {
            // The group state is saved before the rows are cleared and regrouped after they are
            // rebuilt. Drawing is suspended during the bulk add, and the rows are resorted once at
            // the end.
            this.marketDepthTable.SaveGroupsState();
            this.marketDepthTable.SuspendDrawing = true;
            this.marketDepthTable.ClearAll();

            // One row is created for each container of the provider, iterating over an array copy.
            foreach (var dataContainer in this.marketDeptDataProvider.DataContainers.ToArray())
            {
                var row = this.marketDepthTable.AddItem(new MarketDepthTableItem(dataContainer, this.commonCellSettings));
                // Cell 0 has a histogram with a minimum of 0 and no maximum set here, growing to
                // the right.
                row.cells[0].ReadOnly = false;
                row.cells[0].QuickTableEditingInfo = new TableEditingInfo
                {
                    ControlType = ControlType.HistogramInTextControl,
                    TableHistogramItemInfo = new TableHistogramItemInfo
                    {
                        MinValue = 0,
                        Orientation = TableHistogramItemOrientation.Right,
                    }
                };
                // Cell 4 has a histogram fixed to the range 0 to 100, growing to the left.
                row.cells[4].ReadOnly = false;
                row.cells[4].QuickTableEditingInfo = new TableEditingInfo
                {
                    ControlType = ControlType.HistogramInTextControl,
                    TableHistogramItemInfo = new TableHistogramItemInfo
                    {
                        MinValue = 0,
                        MaxValue = 100,
                        Orientation = TableHistogramItemOrientation.Left,
                    }
                };
                // This must follow the two editing-info assignments, because the colour is written
                // into their histogram info.
                UpdateMarketDepthTableRowColor(row, dataContainer.PriceType);
            }

            this.marketDepthTable.Regroup();
            this.marketDepthTable.SuspendDrawing = false;
            this.marketDepthTable.Resort();
        }

        /// <summary>
        /// Occurs when calculating is completed.
        /// </summary>
        private void MarketDeptDataProvider_OnCalculate()
        {
            // The maximum size is copied before UpdateAllItems so that the refreshed rows read the
            // latest value.
            if (this.commonCellSettings != null)
                this.commonCellSettings.MaxAskBidSize = this.marketDeptDataProvider.MaxAskBidSize;
            if (this.marketDepthTable != null)
                this.marketDepthTable.UpdateAllItems();
        }

        private void PowerTradesSettings_OnViewModeChanged(PowerTradesViewMode visualMode)
        {
            // A view-mode change re-evaluates which tables are shown and how they are laid out.
            this.UpdatePanelState();
        }

        /// <summary>
        /// Handles <see cref="IFormattedValueProvider.OnSettingsUpdated"/> event.
        /// </summary>
        private void On_FormattedValueProviderSettingsUpdated()
        {
            // Reformats every power trades row with the updated provider settings.
            if (this.table != null)
                this.table.UpdateAllItems();
        }

        /// <inheritdoc />
        public override IList<SettingItem> Settings
        {
            get
            {
                // The market depth table's settings are saved as a nested group named
                // "MarketDepthTableSI", which the setter reads back.
                var baseSettings = base.Settings;
                if (this.marketDepthTable != null)
                    baseSettings.Add(new SettingItemGroup("MarketDepthTableSI", this.marketDepthTable.Settings, 0) { VisibilityMode = VisibilityMode.OnlyShow });
                try
                {
                    // Stores the height ratio of the two tables. For example, heights of 300 and
                    // 200 save 1.5. Any exception here only leaves out the "vKoef" item.
                    var vKoef = this.table.Layout.Height / this.marketDepthTable.Layout.Height;
                    baseSettings.Add(new SettingItemDouble("vKoef", vKoef, 0) { VisibilityMode = VisibilityMode.OnlyShow });
                }
                catch
                { }
                // The "FreezedChildPlugin" flag is added only for a standalone instance whose
                // window is shown.
                if (!this.ChildMode && this.ParentPlugin == null && this.PluginState == PluginState.WindowShown)
                    baseSettings.Add(new SettingItemBoolean("FreezedChildPlugin", true, 0) { VisibilityMode = VisibilityMode.OnlyShow });
                return baseSettings;
            }
            set
            {
                // The same list is also given to the power trades settings object, which is used
                // as ICustomizable.
                base.Settings = value;
                if (this.PowerTradesSettings != null)
                    (this.PowerTradesSettings as ICustomizable).Settings = value;
                if (this.marketDepthTable != null)
                {
                    // If the "MarketDepthTableSI" group is missing or is not a settings list, the
                    // depth table keeps its current settings.
                    var item = value.GetItemByName("MarketDepthTableSI")?.Value as IList<SettingItem>;
                    if (item != null)
                        this.marketDepthTable.Settings = item;
                }
                try
                {
                    // A saved ratio rebuilds the grid through ReinitializeGridStructure. Any
                    // failure while doing so is ignored.
                    if (value.GetItemByName("vKoef") is SettingItemDouble settingItem)
                    {
                        this.ReinitializeGridStructure((double)settingItem.Value);
                    }
                }
                catch { }
            }
        }

        public TradingPlatform.BusinessLayer.TimeZone TimeZone
        {
            get => this.timeZone;
            set
            {
                this.timeZone = value;
                // All rows are refreshed so that they re-render with the new zone.
                if (this.commonPTSettings != null)
                    this.commonPTSettings.TimeZone = value;
                if (this.table != null)
                    this.table.UpdateAllItems();
            }
        }

        public bool MarketDepthVisible
        {
            get
            {
                // With no power trades settings, both tables count as hidden.
                if (this.PowerTradesSettings == null)
                    return false;
                // True for the Both and DepthOnly view modes.
                return (this.PowerTradesSettings.ViewMode == PowerTradesViewMode.Both || this.PowerTradesSettings.ViewMode == PowerTradesViewMode.DepthOnly);
            }
        }

        public bool TableResultVisible
        {
            get
            {
                if (this.PowerTradesSettings == null)
                    return false;
                // True for the Both and PowerTradesOnly view modes.
                return (this.PowerTradesSettings.ViewMode == PowerTradesViewMode.Both || this.PowerTradesSettings.ViewMode == PowerTradesViewMode.PowerTradesOnly);
            }
        }

        /// <summary>
        /// Changes market depth panel visibility.
        /// </summary>
        /// <param name="updateLayout">if set to <c>true</c> [update layout].</param>
        private void ChangeMarketDepthPanelVisibility(bool updateLayout = true)
        {
            if (this.MarketDepthSettings == null)
                return;

            // The table's visibility and the provider's IsActive flag are set together. Both
            // require the view mode to allow depth and the window to be visible.
            this.Window.Invoke(() =>
            {
                if (this.marketDepthTable != null)
                {
                    var visibility = this.MarketDepthVisible && this.IsPluginVisible;
                    this.marketDepthTable.Layout.Visible = visibility;
                    this.marketDeptDataProvider.IsActive = visibility;
                }

                if (updateLayout)
                    this.OnLayoutUpdated();
            });
        }
        /// <summary>
        /// Changes table panel visibility.
        /// </summary>
        /// <param name="updateLayout">if set to <c>true</c> [update layout].</param>
        private void ChangeTablePanelVisibility(bool updateLayout = true)
        {
            if (this.PowerTradesSettings == null)
                return;

            // The power trades table shows only when the view mode allows it and the window is
            // visible.
            this.Window.Invoke(() =>
            {
                if (this.table != null)
                {
                    var visibility = this.TableResultVisible && this.IsPluginVisible;
                    this.table.Layout.Visible = visibility;
                }

                if (updateLayout)
                    this.OnLayoutUpdated();
            });
        }

        /// <summary>
        /// Applies the market depth visual settings.
        /// </summary>
        private void ApplyMarketDepthVisualSettings()
        {
            if (this.MarketDepthSettings == null)
                return;

            // Each depth row is recoloured by the price type of its container.
            if (this.marketDepthTable != null)
            {
                foreach (var row in this.marketDepthTable.RowsArray)
                {
                    if (row.item is MarketDepthTableItem item)
                        UpdateMarketDepthTableRowColor(row, item.Container.PriceType);
                }
            }
        }

        /// <summary>
        /// Subscriptions to general settings set.
        /// </summary>
        private void SubscribeGeneralSettingsSet(IMarketDepthPanelSettingsSet generalSettings)
        {
            if (generalSettings == null)
                return;

            // The handlers are attached to the set just stored by the MarketDepthSettings setter.
            this.MarketDepthSettings.OnMarketDepthSettingsChanged += this.GeneralPluginSettings_OnMarketDepthSettingsChanged;
            this.MarketDepthSettings.OnMarketDepthVisualSettingsChanged += GeneralSettings_OnMarketDepthVisualSettingsChanged;
            this.ChangeMarketDepthPanelVisibility();
            this.ApplyMarketDepthVisualSettings();
            // The provider's level count is synced with the new settings.
            this.marketDeptDataProvider.Level2Count = this.MarketDepthSettings.Level2LevelsCount;
        }

        /// <summary>
        /// Unsubscribes from DOM settings.
        /// </summary>
        private void UnsubscribeGeneralSettingsSet()
        {
            if (this.MarketDepthSettings == null)
                return;

            this.MarketDepthSettings.OnMarketDepthSettingsChanged -= this.GeneralPluginSettings_OnMarketDepthSettingsChanged;
            this.MarketDepthSettings.OnMarketDepthVisualSettingsChanged -= GeneralSettings_OnMarketDepthVisualSettingsChanged;
        }

        private void GeneralSettings_OnMarketDepthVisualSettingsChanged()
        {
            this.ApplyMarketDepthVisualSettings();
        }

        private void GeneralPluginSettings_OnMarketDepthSettingsChanged()
        {
            // Any change to the depth settings repopulates the depth data.
            this.PopulateMarketDepth();
        }

        /// <summary>
        /// Shows market depth settings screen.
        /// </summary>
        /// <param name="group">Settings group.</param>
        private void ShowMarketDepthSettingsScreen(string group = "View")
        {
            // The "_MD" suffix on the plug-in ID gives this settings window its own marker. The
            // screen edits the market depth table through a wrapper.
            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin()
            {
                Name = "SettingsScreenPlugin",
                Marker = this.ID + "_MD",
                Parameters = new PluginParameters("ICUSTOMIZABLE", new PowerTradesTableSettingsWrapper(this.marketDepthTable)).Add("TITLE", this.PluginInfo.LocalizedTitle + " settings").Add("PARAMETER", group)
            });
        }
        /// <summary>
        /// Updates panel (power trades table and market depth table) visibility and layout depending on values of corresponding settings properties.
        /// </summary>
        private void UpdatePanelState()
        {
            // Both visibility updates skip their own layout pass, and the layout is then updated
            // once at the end.
            this.ChangeMarketDepthPanelVisibility(false);
            this.ChangeTablePanelVisibility(false);

            this.Window.Invoke(() =>
            {
                OnLayoutUpdated();
            });
        }

        private void UpdatePowerTradesTableRowColor(TableRow row)
        {
            if (row != null)
            {
                // Cells 6 and 7 use the buy colour for values above 0 and the sell colour
                // otherwise, so 0 is shown in the sell colour. Cells that do not hold a double
                // keep their colour.
                if (row.cells[6].Value is double positive)
                    row.cells[6].ForeColor = positive > 0 ? Application.Instance.Themes.SelectedTheme.BuyColor : Application.Instance.Themes.SelectedTheme.SellColor;

                if (row.cells[7].Value is double negative)
                    row.cells[7].ForeColor = negative > 0 ? Application.Instance.Themes.SelectedTheme.BuyColor : Application.Instance.Themes.SelectedTheme.SellColor;
            }
        }

        private void UpdateMarketDepthTableRowColor(TableRow row, PriceType priceType)
        {
            // Rows with fewer than five cells are skipped, because cells 0 and 4 are written
            // below.
            if (row == null || row.cells.Count < 5)
                return;

            // Price types other than Ask and Bid get Color.Empty.
            Color color = Color.Empty;

            if (priceType == PriceType.Ask)
                color = this.MarketDepthSettings.AskColor;
            else if (priceType == PriceType.Bid)
                color = this.MarketDepthSettings.BidColor;

            // This relies on the histogram editing info that
            // MarketDeptDataProvider_OnLevel2CountChanged sets on cells 0 and 4.
            row.cells[0].QuickTableEditingInfo.TableHistogramItemInfo.HistogramColor = color;
            row.cells[4].QuickTableEditingInfo.TableHistogramItemInfo.HistogramColor = color;
        }
    }
}
