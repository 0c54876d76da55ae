/*
 * Lists strategies in a main table and shows the metrics and logs of the selected strategy in two
 * side tables. Toolbar buttons, per-row button cells and context menus all act on strategies
 * through one StrategyService instance, which holds the strategies and the current selection. The
 * service's events (added, removed, state, settings, script updated, selection changed, new log)
 * create and refresh rows, button states and the side tables. Table events (selection, edits,
 * button clicks) call back into the service. The grid layout uses two ratios that are saved and
 * restored through Settings, and OnLayoutUpdated lets the main table span the space of a hidden
 * side table.
 */
namespace StrategyManagerPanel
{
    using System;
    using System.Collections;
    using System.Collections.Generic;
    using System.Drawing;
    using System.Linq;
    using System.Threading.Tasks;
    using OpenTelemetry.Metrics;
    using global::StrategyManagerPanel.Service;
    using global::StrategyManagerPanel.TableItems;
    using global::StrategyManagerPanel.Templates;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Utils;
    using TradingPlatform.PresentationLayer;
    using TradingPlatform.PresentationLayer.Plugins;
    using TradingPlatform.PresentationLayer.Plugins.Services.Linking;
    using TradingPlatform.PresentationLayer.Plugins.Services.Linking.EventArgs;
    using TradingPlatform.PresentationLayer.Plugins.Services.Linking.Models.Scopes;
    using TradingPlatform.PresentationLayer.Renderers;
    using TradingPlatform.PresentationLayer.Renderers.Table;
    using TradingPlatform.PresentationLayer.Renderers.Toolbar;

    /// <summary>
    /// A plugin for managing strategies.
    /// </summary>
    public sealed partial class StrategyManagerPanel : TablePlugin, ILinkable, IStrategyManagerTablesVisibility
    {
        /// <summary>
        /// Fallback ratio for grid row 1 when the saved vKoef is NaN or default.
        /// ReinitializeGridStructure multiplies it by 100, so the default gives (int)(100 × 2) =
        /// 200.
        /// </summary>
        private const double VKOEF_SPLITTER1_DEFAULT = 2;
        /// <summary>
        /// Fallback ratio for grid column 0 when the saved vKoef2 is NaN or default. It gives
        /// (int)(100 × 2.5) = 250 in ReinitializeGridStructure.
        /// </summary>
        private const double VKOEF_SPLITTER2_DEFAULT = 2.5;
        private ToolBarRenderer toolBarRenderer;
        private ToolBarRendererButtonItem addStrategyToolbarItem;
        private ToolBarRendererButtonItem startAllToolbarItem;
        private ToolBarRendererButtonItem stopAllToolbarItem;
        private ToolBarRendererButtonItem updateAllToolbarItem;
        private ToolBarRendererButtonItem modeSelectorToolbarItem;

        private INativeControl verticalSplitter;
        private INativeControl horizontalSplitter;
        private Table logTable;
        private Table metricsTable;
        /// <summary>
        /// Table that last received a cell click, set by ChangeFocusedTable from the main table and
        /// the log table. OnKeyDown uses it to route keys, so while it is null and the main table
        /// exists, key presses go nowhere.
        /// </summary>
        private Table focusedTable;

        private NativeMenuItem addStrategyMenuItem;
        private NativeMenuItem removeSelectedStrategyMenuItem;
        private NativeMenuItem runSelectedStrategyMenuItem;
        private NativeMenuItem stopSelectedStrategyMenuItem;
        private NativeMenuItem strategySettingsMenuItem;
        private NativeMenuSeparator strategySeparatorMenuItem;
        private NativeMenuItem startAllMenuItem;
        private NativeMenuItem stopAllMenuItem;
        private NativeMenuItem updateAllMenuItem;
        private NativeMenuItem openBacktestOptimizePanellMenuItem;
        private NativeMenuItem clearAllLogsMenuItem;
        private NativeMenuItem copyLogMenuItem;
        private NativeMenuItem copyStrategySettingsMenuItem;
        private NativeMenuItem pasteStrategySettigsMenuItem;
        private NativeMenuItem setAsDefaultStrategySettingsMenuItem;
        private NativeMenuItem templatesMenuItem;

        /// <summary>
        /// Owns the strategy list, the selection and the copied settings. Every handler below reads
        /// from it or reacts to its events, and Dispose detaches those events before disposing it.
        /// </summary>
        private StrategyService strategyService;

        /// <summary>
        /// Counts OnAsyncTimer calls, so metrics are rebuilt on every second tick rather than on
        /// each one.
        /// </summary>
        private short updateMetricsCounter;

        /// <summary>
        /// Visibility flags for the side tables. They are persisted as ShowMetrics and ShowLogs and
        /// are applied to the controls only in OnLayoutUpdated.
        /// </summary>
        private bool isMetricsTableVisible;
        private bool isLogsTableVisible;

        /// <summary>
        /// Always false, so each expression that ORs it in reduces to its other operand. As a
        /// result, strategy settings can be opened only while a strategy is stopped.
        /// </summary>
        private static bool allowChangeSettingsForRunningStrategy => false;

        /// <summary>
        /// The setter only stores the flag. Controls change on the next OnLayoutUpdated.
        /// </summary>
        public bool IsMetricsTableVisible
        {
            get => this.isMetricsTableVisible;
            set => this.isMetricsTableVisible = value;
        }

        public bool IsLogsTableVisible
        {
            get => this.isLogsTableVisible;
            set => this.isLogsTableVisible = value;
        }

        protected override ToolBarRenderer TopToolBar => this.toolBarRenderer;

        /// <summary>
        /// Fetches the linking service from the base on each read rather than caching it.
        /// </summary>
        public LinkingState LinkingState => base.GetService<LinkingPluginService>().LinkingState;

        /// <summary>
        /// Forwards subscriptions straight to the linking service's event, so handlers are attached
        /// to that service and not to this panel.
        /// </summary>
        public event EventHandler<LinkingEntityEventArgs> LinkingStateChanged
        {
            add { base.GetService<LinkingPluginService>().LinkingStateChanged += value; }
            remove { base.GetService<LinkingPluginService>().LinkingStateChanged -= value; }
        }

        /// <summary>
        /// Returns an object representing information about plugin.
        /// </summary>
        public new static PluginInfo GetInfo() => new()
        {
            Name = "StrategyManagerPanel",
            Group = PluginGroup.Trading,
            Title = loc.key("Strategies manager"),
            ShortName = "StM",
            WindowParameters = NativeWindowParameters.Panel with { AllowDrop = true, BrowserUsageType = BrowserUsageType.ReducedPriority },
            CustomProperties = new Dictionary<string, object>
            {
                ["ALLOW_MANUAL_CREATION"] = true,
            },
        };

        /// <summary>
        /// General plugin settings.
        /// </summary>
        public new static IList<SettingItem> GeneralSettings
        {
            // Builds a new list on each read. The template manager's settings travel as a hidden
            // group, next to the visible restore-after-shutdown flag.
            get => new List<SettingItem>()
            {
                new SettingItemGroup("StrategyTemplateManager", StrategyTemplateManager.Instance.Settings, 0)
                {
                    VisibilityMode = VisibilityMode.None,
                },
                new SettingItemBoolean("restoreStateAfterShutdown", Core.Instance.Strategies.RestoreStateAfterShutdown, 0)
                {
                    Text = loc._("Restore strategies state after shutdown"),
                    VisualGroup = new SettingItemVisualGroup(loc._("General")),
                },
            };
            // Looks each value up by name. When a name is absent or yields no value of the
            // expected type, the current value is left untouched.
            set
            {
                if (value.TryGetValue("StrategyTemplateManager", out List<SettingItem> templatesSetting))
                {
                    StrategyTemplateManager.Instance.Settings = templatesSetting;
                }

                if (value.TryGetValue("restoreStateAfterShutdown", out bool restoreStateAfterShutdown))
                {
                    Core.Instance.Strategies.RestoreStateAfterShutdown = restoreStateAfterShutdown;
                }
            }
        }

        /// <summary>
        /// Returns default plugin size.
        /// </summary>
        public override Size DefaultSize => new(this.UnitSize.Width * 3, this.UnitSize.Height * 2);

        /// <summary>
        /// Method, which returns states dependency of the module.
        /// </summary>
        public override ConnectionDependency GetConnectionStateDependency() => ConnectionDependency.NoDependency;

        /// <inheritdoc />
        protected override TableItem AssociatedTableItem => new StrategyTableItem();

        /// <inheritdoc />
        public override Symbol CurrentSymbol
        {
            // While rows are selected, the first selected row's symbol wins. The setter writes
            // only to the base, so a value that is set shows through only when nothing is
            // selected.
            get => this.table is not null && this.table.SelectedItems.Count > 0 ? this.table.SelectedItems[0].CurrentSymbol : base.CurrentSymbol;
            set => base.CurrentSymbol = value;
        }

        /// <inheritdoc />
        public override Account CurrentAccount
        {
            // Same rule as CurrentSymbol: the first selected row's account wins over the base
            // value.
            get => this.table is not null && this.table.SelectedItems.Count > 0 ? this.table.SelectedItems[0].CurrentAccount : base.CurrentAccount;
            set => base.CurrentAccount = value;
        }

        /// <summary>
        /// Populate plugin with initial data.
        /// </summary>
        /// <param name="args">Startup plugin arguments.</param>
        public override void Populate(PluginParameters args = null)
        {
            // The base populate runs first, then each strategy that already exists is handed to
            // the service. The service's added event then creates its row.
            base.Populate(args);
            foreach (Strategy strategy in Core.Instance.Strategies.Created)
            {
                this.strategyService.AddStrategy(strategy);
            }

            // Toolbar buttons are refreshed once after the bulk load, because the load itself may
            // leave them stale.
            this.UpdateButtonsState();
        }

        /// <summary>
        /// Called when a localization change occurs.
        /// </summary>
        public override void Localize()
        {
            base.Localize();
            // Empty-state texts for the three tables.
            this.table.NoDataMessage = loc._("No running strategies yet");
            this.table.NoDataComment = loc._("Create one and you will be able to manage it using Strategy Manager");
            this.metricsTable.NoDataMessage = loc._("Metrics for selected strategy");
            this.logTable.NoDataMessage = loc._("Logs for selected strategy");
            this.metricsTable.Localize();
            this.logTable.Localize();

            // Toolbar labels are shown upper-cased after translation.
            this.startAllToolbarItem.Text = loc._("Start all").ToUpper();
            this.stopAllToolbarItem.Text = loc._("Stop all").ToUpper();
            this.updateAllToolbarItem.Text = loc._("Update all").ToUpper();
            this.modeSelectorToolbarItem.Text = loc._("View").ToUpper();

            this.addStrategyMenuItem.Text = loc._("Add strategy");
            this.removeSelectedStrategyMenuItem.Text = loc._("Remove selected");
            this.runSelectedStrategyMenuItem.Text = loc._("Run selected");
            this.stopSelectedStrategyMenuItem.Text = loc._("Stop selected");
            this.strategySettingsMenuItem.Text = loc._("Strategy settings");
            this.startAllMenuItem.Text = loc._("Run All");
            this.stopAllMenuItem.Text = loc._("Stop All");
            this.updateAllMenuItem.Text = loc._("Update All");
            this.openBacktestOptimizePanellMenuItem.Text = loc._("Backtest strategy");
            this.clearAllLogsMenuItem.Text = loc._("Clear all");
            this.copyLogMenuItem.Text = loc._("Copy");
            this.setAsDefaultStrategySettingsMenuItem.Text = loc._("Set settings as default");
            this.templatesMenuItem.Text = loc._("Strategy templates");
            this.copyStrategySettingsMenuItem.Text = loc._("Copy Settings");
            this.pasteStrategySettigsMenuItem.Text = loc._("Paste Settings");
        }

        /// <summary>
        /// Component theme changed event handler.
        /// </summary>
        public override void OnThemeChanged()
        {
            base.OnThemeChanged();

            this.metricsTable.OnThemeChanged();
            // Set after the table's own theme update, so this gray on column 0 is the color that
            // remains.
            this.metricsTable.columns[0].ForeColor = Color.Gray;

            this.logTable.OnThemeChanged();
        }

        /// <summary>
        /// Releases all resources used by the <see cref="Plugin" />.
        /// </summary>
        public override void Dispose()
        {
            // Each field is null-checked because Dispose can run on a panel whose controls were
            // never created.
            if (this.addStrategyToolbarItem is not null)
            {
                this.addStrategyToolbarItem.OnMouseClick -= this.AddStrategyToolbarItem_OnMouseClick;
            }

            if (this.startAllToolbarItem is not null)
            {
                this.startAllToolbarItem.OnMouseClick -= this.StartAllToolbarItem_OnMouseClick;
            }

            if (this.stopAllToolbarItem is not null)
            {
                this.stopAllToolbarItem.OnMouseClick -= this.StopAllToolbarItem_OnMouseClick;
            }

            if (this.updateAllToolbarItem is not null)
            {
                this.updateAllToolbarItem.OnMouseClick -= this.UpdateAllToolbarItem_OnMouseClick;
            }

            if (this.modeSelectorToolbarItem is not null)
            {
                this.modeSelectorToolbarItem.OnMouseClick -= this.ModeSelectorToolbarItem_OnMouseClick;
            }

            // All eight service handlers are detached first, then the service itself is disposed.
            if (this.strategyService is not null)
            {
                this.strategyService.OnNewLog -= this.StrategyService_OnNewLog;
                this.strategyService.OnScriptUpdated -= this.StrategyService_OnScriptUpdated;
                this.strategyService.OnStrategyAdded -= this.StrategyService_OnStrategyAdded;
                this.strategyService.OnStrategyRemoved -= this.StrategyService_OnStrategyRemoved;
                this.strategyService.OnStrategyStateChanged -= this.StrategyService_OnStrategyStateChanged;
                this.strategyService.OnBeforeNewStrategyAdded -= this.StrategyService_OnBeforeNewStrategyAdded;
                this.strategyService.OnSelectedStrategyChanged -= this.StrategyService_OnSelectedStrategyChanged;
                this.strategyService.OnStrategySettingsChanged -= this.StrategyService_OnStrategySettingsChanged;
                ((IDisposable)this.strategyService).Dispose();
            }

            // Main-table handlers, including the shared ChangeFocusedTable click handler.
            if (this.table is not null)
            {
                this.table.AfterButtonItem -= this.Table_AfterButtonItem;
                this.table.SelectionChanged -= this.Table_SelectionChanged;
                this.table.ContextMenuReady -= this.Table_ContextMenuReady;
                this.table.AfterEditItem -= this.Table_AfterEditItem;
                this.table.CellClicked -= this.ChangeFocusedTable;
            }

            // Log-table handlers, including its use of the shared ChangeFocusedTable handler.
            if (this.logTable is not null)
            {
                this.logTable.ContextMenuReady -= this.LogTable_ContextMenuReady;
                this.logTable.OnSettingsContextMenuClick -= this.LogTable_OnSettingsContextMenuClick;
                this.logTable.CellClicked -= this.ChangeFocusedTable;
            }

            // The base is disposed last, after every handler has been detached.
            base.Dispose();
        }

        /// <inheritdoc/>
        public override void OnAsyncTimer()
        {
            // Tick 1 leaves the counter at 1. Tick 2 reaches 2, resets it to 0 and rebuilds the
            // metrics, so the log table ticks twice for each metrics refresh.
            this.updateMetricsCounter++;
            if (this.updateMetricsCounter >= 2)
            {
                this.updateMetricsCounter = 0;
                this.UpdateStrategyMetrics();
            }

            this.logTable?.OnTickAsync();
            base.OnAsyncTimer();
        }

        /// <summary>
        /// Plugin settings.
        /// </summary>
        public override IList<SettingItem> Settings
        {
            get
            {
                // Extends the base settings list with the two visibility flags and two hidden
                // layout ratios.
                IList<SettingItem> res = base.Settings;
                res.Add(new SettingItemBoolean("ShowMetrics", this.IsMetricsTableVisible, 60)
                {
                    Text = loc._("Show metrics"),
                });

                res.Add(new SettingItemBoolean("ShowLogs", this.IsLogsTableVisible, 70)
                {
                    Text = loc._("Show logs"),
                });

                // Ratio of the main table's height, minus the horizontal splitter, to the log
                // table's height. For example, (400 − 4) / 198 = 2.0. Math.Max(5, …) keeps the
                // divisor non-zero when the log table is hidden and has height 0, so 396 / 5 gives
                // 79.2.
                var koef1 = (double)(((decimal)(this.table.Layout.Height - this.horizontalSplitter!.Layout.Height)) / (decimal)Math.Max(5, this.logTable!.Layout.Height));
                res.Add(new SettingItemDouble("vKoef", koef1, 0)
                {
                    VisibilityMode = VisibilityMode.None, // Don't show in userinterface
                });

                // Same ratio for widths against the metrics table. For example, (500 − 4) / 200 =
                // 2.48, which ReinitializeGridStructure turns into a column value of (int)(100 ×
                // 2.48) = 248.
                var koef2 = (double)(((decimal)(this.table.Layout.Width - this.verticalSplitter!.Layout.Width)) / (decimal)Math.Max(5, this.metricsTable!.Layout.Width));
                res.Add(new SettingItemDouble("vKoef2", koef2, 0)
                {
                    VisibilityMode = VisibilityMode.None, // Don't show in userinterface
                });

                return res;
            }

            set
            {
                // Base settings are applied before the panel's own items.
                base.Settings = value;

                // Applied only when the item exists and holds a bool. Otherwise the flag keeps its
                // value.
                if (value.GetItemByName("ShowMetrics")?.Value is bool isMetricsTableVisible)
                {
                    this.IsMetricsTableVisible = isMetricsTableVisible;
                }

                if (value.GetItemByName("ShowLogs")?.Value is bool isLogsTableVisible)
                {
                    this.IsLogsTableVisible = isLogsTableVisible;
                }

                // The grid is rebuilt only when both ratios are present as SettingItemDouble. Any
                // exception is logged and swallowed, so the flags applied above stay in effect.
                try
                {
                    var koef1 = value.GetItemByName("vKoef") as SettingItemDouble;
                    if (koef1 is not null)
                    {
                        var koef2 = value.GetItemByName("vKoef2") as SettingItemDouble;
                        if (koef2 is not null)
                        {
                            // The casts throw if a Value is not a double. The catch below handles
                            // that case.
                            this.ReinitializeGridStructure((double)koef1.Value, (double)koef2.Value);
                        }
                    }
                }
                catch (Exception ex)
                {
                    Core.Instance.Loggers.Log(ex);
                }
            }
        }

        /// <summary>
        /// Places the three tables and two splitters on the grid. A hidden side table lets the main
        /// table span all 3 rows or columns and gain a 3-unit margin on that side.
        /// </summary>
        protected override void OnLayoutUpdated()
        {
            base.OnLayoutUpdated();

            if (this.table is not null)
            {
                // Right and bottom margins are 0 when a side table sits there and 3 when the main
                // table reaches the panel edge.
                this.table.Layout.Margin = new NativeThickness(3, -3, this.IsMetricsTableVisible ? 0 : 3, this.IsLogsTableVisible ? 0 : 3);
                this.table.Layout.RowSpan = this.IsLogsTableVisible ? 1 : 3;
                this.table.Layout.ColumnSpan = this.IsMetricsTableVisible ? 1 : 3;
            }

            if (this.metricsTable is not null)
            {
                // The metrics table follows its flag and spans all 3 rows when the logs are
                // hidden.
                this.metricsTable.Layout.Visible = this.IsMetricsTableVisible;
                this.metricsTable.Layout.Margin = new NativeThickness(0, -3, 3, this.IsLogsTableVisible ? 0 : 3);
                this.metricsTable.Layout.RowSpan = this.IsLogsTableVisible ? 1 : 3;
            }

            if (this.logTable is not null)
            {
                this.logTable.Layout.Visible = this.IsLogsTableVisible;
                // The log table always runs along the bottom across all 3 columns.
                this.logTable.Layout.ColumnSpan = 3;
                this.logTable.Layout.Margin = new NativeThickness(3, 0, 3, 3);
            }

            if (this.toolBarRenderer is not null)
            {
                this.toolBarRenderer.Layout.Margin = this.NonClientMargin;
                this.toolBarRenderer.Layout.VerticalAlignment = NativeVerticalAlignment.Top;
                // A height of 0 hides the toolbar without removing it.
                this.toolBarRenderer.Layout.Height = this.ShowToolBar ? 30 : 0;
            }

            // Splitters follow the visibility of the table they resize. The vertical splitter
            // takes the same row span and bottom margin as the metrics table.
            this.verticalSplitter.Layout.Visible = this.IsMetricsTableVisible;
            this.verticalSplitter.Layout.RowSpan = this.IsLogsTableVisible ? 1 : 3;
            this.verticalSplitter.Layout.Margin = new NativeThickness(0, -3, 0, this.IsLogsTableVisible ? 0 : 3);

            this.horizontalSplitter.Layout.Visible = this.IsLogsTableVisible;
        }

        /// <inheritdoc/>
        public override void OnKeyDown(NativeKeyEventArgs ev)
        {
            // Keys go through the base handling only for the main table. A focused log or metrics
            // table gets them through ProcessKeyDown instead.
            if (this.focusedTable == this.table)
            {
                base.OnKeyDown(ev);
            }
            else
            {
                this.focusedTable?.ProcessKeyDown(ev);
            }
        }

        private void StopAllToolbarItem_OnMouseClick(ToolBarRendererBaseItem obj) => this.StopAllStrategies();

        private void StartAllToolbarItem_OnMouseClick(ToolBarRendererBaseItem obj) => this.StartAllStrategies();

        /// <summary>
        /// Task.Run moves the update of all strategies onto the thread pool, so the click returns
        /// immediately.
        /// </summary>
        private void UpdateAllToolbarItem_OnMouseClick(ToolBarRendererBaseItem obj) => Task.Run(this.UpdateAllStrategies);

        private void AddStrategyToolbarItem_OnMouseClick(ToolBarRendererBaseItem obj) => this.ShowStrategyLookup();

        private void ModeSelectorToolbarItem_OnMouseClick(ToolBarRendererBaseItem obj)
        {
            // Opens the mode popup with this panel as PARAMETER. It appears below the View button,
            // 80 pixels left of its left edge, converted to screen coordinates.
            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
            {
                Name = "StrategyManagerModePopupScreen",
                Parameters = new PluginParameters("PARAMETER", this).Add("POSITION", this.toolBarRenderer.PointToScreen(this.modeSelectorToolbarItem.ClientRectangle.Left - 80, this.modeSelectorToolbarItem.ClientRectangle.Bottom)),
            });
        }

        /// <summary>
        /// Column 1 is the text box set up in StrategyService_OnStrategyAdded. Edits there rename
        /// the strategy instance, while edits in any other column only refresh the row.
        /// </summary>
        private void Table_AfterEditItem(object sender, TableItem item, int index, object value, int comboIndex)
        {
            if (item is not StrategyTableItem strategyItem)
            {
                return;
            }

            if (index == 1)
            {
                strategyItem.StrategyWrapper.Strategy.InstanceName = value.ToString();
            }

            item.OnUpdate();
        }

        /// <summary>
        /// Button columns match the cells made editable in StrategyService_OnStrategyAdded. Index 5
        /// opens settings, 6 toggles run or stop, 7 deletes and 8 updates.
        /// </summary>
        private void Table_AfterButtonItem(TableItem item, int index)
        {
            if (item is not StrategyTableItem tableItem)
            {
                return;
            }

            var wrapper = tableItem.StrategyWrapper;

            switch (index)
            {
                case 5:
                    // Settings open only for a stopped strategy, because
                    // allowChangeSettingsForRunningStrategy is false.
                    if (IsEditStrategyAllowed(wrapper))
                    {
                        ShowStrategySettings(wrapper);
                    }

                    break;
                case 6:
                    InvokeStrategyAction(wrapper);
                    break;
                case 7:
                    // A running strategy cannot be deleted. The click then shows no prompt and
                    // only refreshes the row.
                    if (!wrapper.IsRunning)
                    {
                        Application.Instance.Notifications.ShowConfirmation(
                            string.Format(loc._("Are you sure you want to delete '{0}' script?"), wrapper.CustomStrategyName),
                            (action) =>
                            {
                                if (action == MessageBoxResult.Yes)
                                {
                                    // Removal runs on the thread pool, and only after Yes is
                                    // chosen.
                                    Task.Run(() => StrategyService.RemoveStrategy(wrapper.Strategy));
                                }
                            });
                    }

                    break;
                case 8:
                    // The update runs off the UI thread. The button is only clickable when cell 8
                    // is not read-only, which depends on NewVersionAvailable.
                    Task.Run(() => this.strategyService.UpdateStrategy(wrapper));
                    break;
            }

            // Runs for every index, including columns without a case.
            item.OnUpdate();
        }

        private void Table_SelectionChanged(object sender, EventArgs e)
        {
            // Only the first selected row becomes the service's selection. An empty or null
            // selection sends null, which clears the metrics table in
            // StrategyService_OnSelectedStrategyChanged.
            if (this.table.SelectedItems?.FirstOrDefault() is StrategyTableItem strategyTableItem)
            {
                this.strategyService.SelectStategy(strategyTableItem.StrategyWrapper.Strategy);
            }
            else
            {
                this.strategyService.SelectStategy(null);
            }
        }

        private void Table_ContextMenuReady(NativeContextMenu menu)
        {
            // Menu state is recomputed each time the menu opens, from the service's selection and
            // the table's current selection.
            var strategy = this.strategyService.SelectedStrategy;
            var isSelectedStrategyRunning = strategy?.IsRunning ?? false;
            // With the constant false, this is enabled exactly when the selected strategy is not
            // running. With no selection it is enabled but hidden by the next line.
            this.strategySettingsMenuItem.Enabled = !isSelectedStrategyRunning || (allowChangeSettingsForRunningStrategy && strategy != null);
            this.strategySettingsMenuItem.Visible = strategy != null;
            this.strategySeparatorMenuItem.Visible = strategy != null;
            this.copyStrategySettingsMenuItem.Enabled = strategy != null;
            // Paste is enabled only for a stopped strategy whose key has copied settings stored,
            // so settings never cross strategy types.
            this.pasteStrategySettigsMenuItem.Enabled = strategy != null && !isSelectedStrategyRunning && this.strategyService.HasCopiedStrategySettings(strategy.Strategy.Key);
            this.setAsDefaultStrategySettingsMenuItem.Enabled = strategy != null;

            this.startAllMenuItem.Enabled = this.strategyService.HasStoppedStrategies;
            this.stopAllMenuItem.Enabled = this.strategyService.HasWorkingStrategies;
            this.updateAllMenuItem.Enabled = this.strategyService.HasNewVersionAvailableStrategies;

            // Enabled when at least one selected strategy is stopped. A null selection yields
            // null, and null == true is false.
            this.removeSelectedStrategyMenuItem.Enabled = this.table.SelectedItems?
                .OfType<StrategyTableItem>()
                .Select(x => x.StrategyWrapper)
                .Any(x => !x.IsRunning) == true;

            this.runSelectedStrategyMenuItem.Enabled = this.table.SelectedItems?
                .OfType<StrategyTableItem>()
                .Select(x => x.StrategyWrapper)
                .Any(x => !x.IsRunning) == true;

            // Enabled when at least one selected strategy is running.
            this.stopSelectedStrategyMenuItem.Enabled = this.table.SelectedItems?
                .OfType<StrategyTableItem>()
                .Select(x => x.StrategyWrapper)
                .Any(x => x.IsRunning) == true;

            // The templates submenu is rebuilt on every opening. It holds a Save entry, then a
            // separator and one entry per saved template if any exist.
            this.templatesMenuItem.Items?.Clear();
            this.templatesMenuItem.Enabled = strategy != null;
            if (this.templatesMenuItem.Enabled)
            {
                // The key is captured once so every menu action below works on this strategy type.
                var strategyKey = strategy.Strategy.Key;
                this.templatesMenuItem.Items!.Add(new NativeMenuItem()
                {
                    Text = loc._("Save strategy template"),
                    Action = this.ContextMenuItem_SaveStrategyTemplate,
                });

                if (StrategyTemplateManager.Instance.HasTemplates(strategyKey))
                {
                    this.templatesMenuItem.Items!.Add(new NativeMenuSeparator());

                    foreach (var item in StrategyTemplateManager.Instance.GetAvailableTemplates(strategyKey))
                    {
                        // Template entries are disabled while the strategy runs, which also blocks
                        // their Apply, Rename and Remove children.
                        this.templatesMenuItem.Items!.Add(new NativeMenuItem()
                        {
                            Text = item.Name,
                            Enabled = !isSelectedStrategyRunning,
                            Items = new List<NativeMenuItem>()
                            {
                                new NativeMenuItem()
                                {
                                    Text = loc._("Apply"),
                                    Action = (n) => strategy.Strategy.Settings = item.GetSettings(),
                                },
                                new NativeMenuItem()
                                {
                                    Text = loc._("Rename"),
                                    Action = (n) =>
                                    {
                                        // The rename dialog opens prefilled with the current
                                        // template name and does not accept an empty name.
                                        var renamable = new Renamable()
                                        {
                                            AllowEmptyName = false,
                                            Name = item.Name,
                                        };

                                        Action<IRenamable> callback = (a) =>
                                        {
                                            // Renames from the name captured when the menu was
                                            // built to the name entered in the dialog.
                                            StrategyTemplateManager.Instance.RenameStrategyTemplate(strategyKey, item.Name, a.Name);
                                        };

                                        Application.Instance.SendCommand(new ApplicationCommandOpenPlugin()
                                        {
                                            Name = "RenamePlugin",
                                            Marker = this.ID,
                                            Parameters = new PluginParameters("PARAMETER", renamable)
                                                .Add("TITLE", loc._("Create template"))
                                                .Add("TEXT", loc._("Name"))
                                                .Add("CALLBACK", callback),
                                        });
                                    },
                                },
                                new NativeMenuItem()
                                {
                                    Text = loc._("Remove"),
                                    Action = (n) => StrategyTemplateManager.Instance.RemoveStrategyTemplate(strategyKey, item.Name),
                                },
                            },
                        });
                    }
                }
            }

            // Shown only after every item's state and the templates submenu are set.
            this.ShowContextMenu(menu);
        }

        private void ContextMenuItem_ClearAllLogs(NativeMenuItem n)
        {
            // The selected strategy's stored logs are cleared too, so reselecting it does not
            // replay them into the table.
            this.strategyService.SelectedStrategy?.Logs.Clear();
            if (this.logTable.RealRowsCount > 0)
            {
                this.logTable.ClearAll();
            }
        }

        private void LogTable_ContextMenuReady(NativeContextMenu menu)
        {
            // Clear all is enabled only when the log table has rows.
            this.clearAllLogsMenuItem.Enabled = this.logTable.RealRowsCount > 0;
            this.ShowContextMenu(menu);
        }

        private void LogTable_OnSettingsContextMenuClick()
        {
            // Opens the generic settings screen with the log table as the object to customize,
            // under a fixed marker.
            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin()
            {
                Name = "SettingsScreenPlugin",
                Marker = "LogTableSettings",
                Parameters = new PluginParameters()
                    .Add("TITLE", loc._("Logs table settings"))
                    .Add("ICUSTOMIZABLE", this.logTable),
            });
        }

        private void ContextMenuItem_CopyLog(NativeMenuItem n)
        {
            this.logTable.CopyAction();
        }

        private void ContextMenuItem_AddStrategy(NativeMenuItem n)
        {
            this.ShowStrategyLookup();
        }

        private void ContextMenuItem_RemoveSelectedStrategies(NativeMenuItem n)
        {
            // After a Yes, removal runs on the thread pool. The selection is read when the task
            // runs, not when the menu item was clicked.
            Application.Instance.Notifications.ShowConfirmation(
                loc._("Are you sure you want to delete all selected strategies?"),
                (action) =>
                {
                    if (action == MessageBoxResult.Yes)
                    {
                        Task.Run(() =>
                        {
                            foreach (var strategy in this.table.GetSelectedItems<StrategyWrapper>())
                            {
                                StrategyService.RemoveStrategy(strategy.Strategy);
                            }
                        });
                    }
                });
        }

        /// <summary>
        /// With existing templates for this key, opens a dialog that can create a new template or
        /// replace a listed one. Otherwise it opens a rename dialog that creates the first
        /// template.
        /// </summary>
        private void ContextMenuItem_SaveStrategyTemplate(NativeMenuItem item)
        {
            if (this.table.SelectedItems?.FirstOrDefault() is not StrategyTableItem strategyTableItem)
            {
                return;
            }

            var strategy = strategyTableItem.StrategyWrapper.Strategy;

            if (StrategyTemplateManager.Instance.HasTemplates(strategy.Key))
            {
                // Existing template names are passed to the dialog.
                var availableLists = StrategyTemplateManager.Instance.GetAvailableTemplates(strategy.Key).Select(t => t.Name).ToArray();
                Application.Instance.SendCommand(new ApplicationCommandOpenPlugin()
                {
                    Name = "ListItemsCreatorPlugin",
                    Marker = this.ID,
                    Parameters = new PluginParameters().Add("TITLE", loc._("Create template"))

                    .Add("availableLists", availableLists)
                .Add("defaultName", "New template")

                        .Add("OnSaveClick", (Action<string>)((newName) =>
                        {
                            // Settings are read when the callback fires, not when the menu was
                            // opened.
                            StrategyTemplateManager.Instance.CreateStrategyTemplate(strategy.Key, newName, strategy.Settings);
                        }))

                        .Add("OnReplaceClick", (Action<string>)((replaceName) =>
                        {
                            StrategyTemplateManager.Instance.ReplaceStrategyTemplate(strategy.Key, replaceName, strategy.Settings);
                        })),
                });
            }
            else
            {
                // Default name offered for the first template. Empty names are not accepted.
                var renamable = new Renamable()
                {
                    AllowEmptyName = false,
                    Name = "New template",
                };

                Action<IRenamable> callback = (n) =>
                {
                    StrategyTemplateManager.Instance.CreateStrategyTemplate(strategy.Key, n.Name, strategy.Settings);
                };

                Application.Instance.SendCommand(new ApplicationCommandOpenPlugin()
                {
                    Name = "RenamePlugin",
                    Marker = this.ID,
                    Parameters = new PluginParameters("PARAMETER", renamable)
                        .Add("TITLE", loc._("Create template"))
                        .Add("TEXT", loc._("Name"))
                        .Add("CALLBACK", callback),
                });
            }
        }

        private void ContextMenuItem_RunSelectedStrategies(NativeMenuItem n)
        {
            if (this.table.SelectedItems is null)
            {
                return;
            }

            // ToList captures the stopped strategies before any run starts. Each run is started
            // without awaiting.
            this.table.SelectedItems
                .OfType<StrategyTableItem>()
                .Select(x => x.StrategyWrapper)
                .Where(x => !x.IsRunning)
                .ToList()
                .ForEach(x => x.RunStrategyAsync());
        }

        private void ContextMenuItem_StopSelectedStrategies(NativeMenuItem n)
        {
            if (this.table.SelectedItems is null)
            {
                return;
            }

            // Same pattern for stopping: the running strategies are captured first, then each is
            // stopped without awaiting.
            this.table.SelectedItems
                .OfType<StrategyTableItem>()
                .Select(x => x.StrategyWrapper)
                .Where(x => x.IsRunning)
                .ToList()
                .ForEach(x => x.StopStrategyAsync());
        }

        private void ContextMenuItem_StrategySettings(NativeMenuItem n)
        {
            // Unlike the button in cell 5, this path does not check IsEditStrategyAllowed. The
            // menu item itself is disabled for a running strategy in Table_ContextMenuReady.
            if (this.strategyService.SelectedStrategy is not null)
            {
                ShowStrategySettings(this.strategyService.SelectedStrategy);
            }
        }

        private void ContextMenuItem_StartAll(NativeMenuItem n) => this.StartAllStrategies();

        private void ContextMenuItem_StopAll(NativeMenuItem n) => this.StopAllStrategies();

        private void ContextMenuItem_UpdateAll(NativeMenuItem a) => Task.Run(this.UpdateAllStrategies);

        private void ContextMenuItem_OpenBacktestOptimizePanel(NativeMenuItem n)
        {
            if (this.strategyService.SelectedStrategy is null)
            {
                return;
            }

            // The backtest panel receives the strategy key and its current settings.
            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin()
            {
                Name = "BacktestOptimizePanel",
                Parameters = new PluginParameters("ScriptKey", this.strategyService.SelectedStrategy.Strategy.Key)
                .Add("StrategySettings", this.strategyService.SelectedStrategy.Strategy.Settings),
            });
        }

        private void ContextMenuItem_CopyStrategySettings(NativeMenuItem n)
        {
            if (this.strategyService.SelectedStrategy is not null)
            {
                this.strategyService.CopyStrategySettings(this.strategyService.SelectedStrategy);
            }
        }

        private void ContextMenuItem_PasteStrategySettings(NativeMenuItem n)
        {
            var strategy = this.strategyService.SelectedStrategy?.Strategy;
            // Settings are replaced only when copied settings exist for the same strategy key.
            if (strategy is not null && this.strategyService.TryGetCopiedStrategySettings(strategy.Key, out var settings))
            {
                strategy.Settings = settings;
            }
        }

        private void StrategyService_OnNewLog(StrategyWrapper strategyWrapper, LoggerEvent loggerEvent)
        {
            // Adds the event to the log table through AddTableLogItem, which colors it by level.
            this.AddTableLogItem(loggerEvent);
        }

        private void StrategyService_OnScriptUpdated(StrategyWrapper strategyWrapper)
        {
            // Finds the wrapper's row by Equals, refreshes its buttons and display, and stops at
            // the first match.
            foreach (TableRow row in this.table.RowsArray)
            {
                if (row.item is StrategyTableItem tableItem && tableItem.StrategyWrapper.Equals(strategyWrapper))
                {
                    UpdateStrategyTableItemButtonsState(row, strategyWrapper);
                    tableItem.OnUpdate();
                    break;
                }
            }

            // Toolbar state is refreshed, because an update can change
            // HasNewVersionAvailableStrategies.
            this.UpdateButtonsState();
        }

        private void StrategyService_OnStrategyAdded(StrategyWrapper strategyWrapper)
        {
            // Each new strategy gets a row, and the cells below are turned into controls that
            // raise AfterEditItem and AfterButtonItem.
            var row = this.table.AddItem(new StrategyTableItem(strategyWrapper));

            // show editbox
            row.cells[1].ReadOnly = false;
            // Column 1 becomes a text box set to apply on each input. Table_AfterEditItem writes
            // its value to InstanceName.
            row.cells[1].QuickTableEditingInfo = new TableEditingInfo()
            {
                ControlType = ControlType.TextBox,
                Settings = new SettingItemString("Instance", string.Empty)
                {
                    ApplyOnEachInput = true,
                },
            };

            // Column 5 becomes an image-only button, handled as settings in Table_AfterButtonItem.
            row.cells[5].ReadOnly = false;
            row.cells[5].QuickTableEditingInfo = new TableEditingInfo()
            {
                    ControlType = ControlType.TextButton,
                    OnlyImageForButton = true,
                    ButtonGlyph = "\ue95c",
            };

            // Column 6 becomes a text button, handled as run or stop.
            row.cells[6].ReadOnly = false;
            row.cells[6].QuickTableEditingInfo = new TableEditingInfo()
            {
                ControlType = ControlType.TextButton,
            };

            // Column 7 becomes an image-only button, handled as delete.
            row.cells[7].ReadOnly = false;
            row.cells[7].QuickTableEditingInfo = new TableEditingInfo()
            {
                    ControlType = ControlType.TextButton,
                    OnlyImageForButton = true,
                    ButtonGlyph = "\ue907",
            };

            // Column 8 becomes a text button, handled as update.
            row.cells[8].ReadOnly = false;
            row.cells[8].QuickTableEditingInfo = new TableEditingInfo()
            {
                ControlType = ControlType.TextButton,
            };

            // The button states are set once here so a running or outdated strategy shows the
            // right buttons from the start.
            UpdateStrategyTableItemButtonsState(row, strategyWrapper);

            this.UpdateButtonsState();
        }

        private void StrategyService_OnStrategyRemoved(StrategyWrapper strategyWrapper)
        {
            // If the removed strategy was selected, its logs and metrics are cleared from the side
            // tables.
            if (this.strategyService.SelectedStrategy is not null && this.strategyService.SelectedStrategy.Equals(strategyWrapper))
            {
                this.logTable.ClearAll();
                this.metricsTable.ClearAll();
            }

            // Removes the first row that holds the wrapper.
            foreach (TableRow row in this.table.RowsArray)
            {
                if (row.item is StrategyTableItem tableItem && tableItem.StrategyWrapper.Equals(strategyWrapper))
                {
                    this.table.RemoveItem(tableItem.ItemId);
                    break;
                }
            }

            this.UpdateButtonsState();
        }

        private void StrategyService_OnStrategyStateChanged(StrategyWrapper strategyWrapper)
        {
            // Refreshes the row's buttons, such as delete, after a run or stop.
            foreach (TableRow row in this.table.RowsArray)
            {
                if (row.item is StrategyTableItem tableItem && tableItem.StrategyWrapper.Equals(strategyWrapper))
                {
                    UpdateStrategyTableItemButtonsState(row, strategyWrapper);
                    tableItem.OnUpdate();
                    break;
                }
            }

            // The toolbar is recomputed, because start-all and stop-all depend on running states.
            this.UpdateButtonsState();
        }

        private void StrategyService_OnBeforeNewStrategyAdded(Strategy strategy)
        {
            // Before a strategy is added, saved default settings for its key, if any, replace its
            // own settings.
            if (StrategyTemplateManager.Instance.TryGetDefaultSettigns(strategy.Key, out var settings))
            {
                strategy.Settings = settings;
            }
        }

        private void StrategyService_OnStrategySettingsChanged(StrategyWrapper strategyWrapper)
        {
            // Returns at the first match and leaves the toolbar state unchanged.
            foreach (TableRow row in this.table.RowsArray)
            {
                if (row.item is StrategyTableItem tableItem && tableItem.StrategyWrapper.Equals(strategyWrapper))
                {
                    UpdateStrategyTableItemButtonsState(row, strategyWrapper);
                    tableItem.OnUpdate();
                    return;
                }
            }
        }

        private void StrategyService_OnSelectedStrategyChanged(StrategyWrapper strategyWrapper)
        {
            // Logs are cleared on any selection change, and metrics only when the selection
            // becomes null.
            if (this.logTable.RealRowsCount > 0)
            {
                this.logTable.ClearAll();
            }

            if (strategyWrapper is null)
            {
                this.metricsTable.ClearAll();
            }

            if (strategyWrapper is not null)
            {
                // Replays the new selection's stored logs. ToList snapshots them so logs added
                // meanwhile do not disturb the loop.
                foreach (var logItem in strategyWrapper.Logs.ToList())
                {
                    this.AddTableLogItem(logItem);
                }

                // Metrics are rebuilt on the thread pool right away instead of waiting for the
                // next second timer tick.
                Task.Run(() => this.UpdateStrategyMetrics());
            }
        }

        private void ContextMenuItem_SetStrategySettingsAsDefault(NativeMenuItem item)
        {
            if (this.table.SelectedItems?.FirstOrDefault() is not StrategyTableItem strategyTableItem)
            {
                return;
            }

            var strategy = strategyTableItem.StrategyWrapper.Strategy;
            // Stores the first selected strategy's settings as the default.
            // StrategyService_OnBeforeNewStrategyAdded applies them to later strategies with the
            // same key.
            StrategyTemplateManager.Instance.SetAsDefault(strategy.Key, strategy.Settings);
            Application.Instance.Notifications.ShowNotification("Strategy settings saved", "As default");
        }

        private void ChangeFocusedTable(Table table, int columnIndex, int rowIndex)
        {
            // Shared click handler. The table that was clicked becomes the target of OnKeyDown.
            this.focusedTable = table;
        }

        /// <summary>
        /// Builds the 4-row, 3-column grid. Row 1 uses (int)(100 × vKoef) and column 0 uses
        /// (int)(100 × vKoef2), against 100 for the last row and column. A ratio of 2.999 truncates
        /// to 299.
        /// </summary>
        private void ReinitializeGridStructure(double vKoef = VKOEF_SPLITTER1_DEFAULT, double vKoef2 = VKOEF_SPLITTER2_DEFAULT)
        {
            // NaN or default ratios, such as those from a missing or zero saved value, fall back
            // to the constants.
            if (vKoef.IsNanOrDefault())
            {
                vKoef = VKOEF_SPLITTER1_DEFAULT;
            }

            if (vKoef2.IsNanOrDefault())
            {
                vKoef2 = VKOEF_SPLITTER2_DEFAULT;
            }

            int splitterSize = 100;

            var grid = new NativeGridDefinition()
            {
                Rows = new List<NativeGridItemDefinitionDefinition>()
                {
                    new NativeGridItemDefinitionDefinition(true, 100),
                    new NativeGridItemDefinitionDefinition(false, (int)(splitterSize * vKoef)),
                    new NativeGridItemDefinitionDefinition(true, 100),
                    new NativeGridItemDefinitionDefinition(false, splitterSize),
                },

                Columns = new List<NativeGridItemDefinitionDefinition>()
                {
                    new NativeGridItemDefinitionDefinition(false, (int)(splitterSize * vKoef2)),
                    new NativeGridItemDefinitionDefinition(true, 100),
                    new NativeGridItemDefinitionDefinition(false, splitterSize),
                },
            };

            this.Window.ReinitializeGridStructure(grid);
        }

        private void AddTableLogItem(LoggerEvent loggerEvent)
        {
            // Adds the log row. Only Error and Ok get a theme color on column 1, and other levels
            // keep the default.
            var row = this.logTable.AddItem(new LogTableItem(loggerEvent));
            switch (loggerEvent.Type)
            {
                case LoggingLevel.Error:
                    row.cells[1].ForeColor = Application.Instance.Themes.SelectedTheme.DangerColor;
                    break;
                case LoggingLevel.Ok:
                    row.cells[1].ForeColor = Application.Instance.Themes.SelectedTheme.SuccessColor;
                    break;
            }
        }

        /// <summary>
        /// Rebuilds the metrics table from scratch for the selected strategy. It does nothing when
        /// no strategy is selected. It is called from the timer and from the thread pool.
        /// </summary>
        private void UpdateStrategyMetrics()
        {
            if (this.strategyService.SelectedStrategy is null)
            {
                return;
            }

            List<StrategyMetric> metricList = this.strategyService.SelectedStrategy.Strategy.GetMetrics();
            // Flushed after reading, so each refresh starts from the list just read.
            this.strategyService.SelectedStrategy.FlushMetrics();

            // Cleared even when GetMetrics returns null, in which case only the exported items are
            // shown.
            this.metricsTable.ClearAll();

            if (metricList is not null)
            {
                foreach (var metric in metricList)
                {
                    this.metricsTable.AddItem(new MetricsTableItem(metric));
                }
            }

            foreach (Metric strategyMetric in this.strategyService.SelectedStrategy.ExportedItems)
            {
                this.metricsTable.AddItem(new MetricsTableItem(new StrategyMetric()
                {
                    Name = string.IsNullOrEmpty(strategyMetric.Description) ? strategyMetric.Name : strategyMetric.Description,
                    FormattedValue = strategyMetric.FormatMetricValue(),
                }));
            }
        }

        private void ShowStrategyLookup()
        {
            // Opens the strategy picker below the add button. The chosen strategy is added on the
            // thread pool, and the row appears through StrategyService_OnStrategyAdded.
            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin()
            {
                Name = "StrategiesLookupPlugin",
                Parameters = new PluginParameters().Add("CALLBACK", (Action<StrategyInfo>)((arg) => { Task.Run(() => this.strategyService.AddStrategy(arg)); }))
                    .Add("POSITION", this.toolBarRenderer.PointToScreen(this.addStrategyToolbarItem.ClientRectangle.Left, this.addStrategyToolbarItem.ClientRectangle.Bottom)),
            });
        }

        /// <summary>
        /// Opens settings with the custom name as the marker, so each strategy gets its own
        /// settings screen.
        /// </summary>
        private static void ShowStrategySettings(StrategyWrapper strategyWrapper)
        {
            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin()
            {
                Name = "SettingsScreenPlugin",
                Marker = strategyWrapper.CustomStrategyName,
                Parameters = GetEditParameters(strategyWrapper),
            });
        }

        /// <summary>
        /// Toggles a strategy between running and stopped without awaiting.
        /// </summary>
        private static void InvokeStrategyAction(StrategyWrapper wrapper)
        {
            if (wrapper.IsRunning)
            {
                wrapper.StopStrategyAsync();
            }
            else
            {
                wrapper.RunStrategyAsync();
            }
        }

        private void StartAllStrategies() => this.strategyService.StartAllStrategies();

        private void StopAllStrategies() => this.strategyService.StopAllStrategies();

        private void UpdateAllStrategies() => this.strategyService.UpdateAllStrategies();

        private void UpdateButtonsState()
        {
            // Each toolbar button is enabled from the matching service flag. This is called after
            // any add, remove, state or script change.
            this.startAllToolbarItem.Enabled = this.strategyService.HasStoppedStrategies;
            this.stopAllToolbarItem.Enabled = this.strategyService.HasWorkingStrategies;
            this.updateAllToolbarItem.Enabled = this.strategyService.HasNewVersionAvailableStrategies;
        }

        /// <summary>
        /// Syncs a row's button cells with its strategy. Delete is disabled while running, and
        /// update is read-only unless a new version is available.
        /// </summary>
        private static void UpdateStrategyTableItemButtonsState(TableRow row, StrategyWrapper strategyWrapper)
        {
            if (row.item is not StrategyTableItem)
            {
                return;
            }

            row.cells[5].QuickTableEditingInfo.IsDisabled = strategyWrapper.IsRunning || allowChangeSettingsForRunningStrategy;
            row.cells[5].QuickTableEditingInfo.IsDisabled = false;

            row.cells[7].QuickTableEditingInfo.IsDisabled = strategyWrapper.IsRunning;
            row.cells[8].ReadOnly = !strategyWrapper.NewVersionAvailable;
        }

        private static PluginParameters GetEditParameters(object args)
        {
            // Anything other than a wrapper yields empty parameters.
            if (args is not StrategyWrapper strategyWrapper)
            {
                return new();
            }

            // The title joins the custom name with the word "settings", and the strategy itself is
            // the object to customize.
            return new PluginParameters()
                .Add("TITLE", strategyWrapper.CustomStrategyName + " " + loc._("settings"))
                .Add("ICUSTOMIZABLE", strategyWrapper.Strategy);
        }

        private static bool IsEditStrategyAllowed(object args)
        {
            // Anything other than a wrapper is never editable. A wrapper is editable only while
            // stopped, because the constant is false.
            if (args is not StrategyWrapper strategyWrapper)
            {
                return false;
            }

            return !strategyWrapper.IsRunning || allowChangeSettingsForRunningStrategy;
        }
    }
}
