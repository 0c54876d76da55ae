/*
 * Hosts a panel where the user picks a strategy, runs single backtests or an optimization over it,
 * and browses the results along with each run's logs and metrics. Initialize builds the view
 * controllers and three native tables, Populate fills them from plugin parameters, and the
 * Settings property saves and restores all panel state as hidden setting groups. Choosing a
 * strategy in the lookup releases the previous results holder and optimization manager, then
 * fetches new ones for that strategy from two static services; Dispose releases them too.
 * Selecting a row in the results table sets CurrentBacktestResult, which streams that run's logs
 * into the logs table and drives the metrics table, refreshed on every async timer tick. Slow work
 * such as starting runs, removing results or stopping an optimization is pushed onto background
 * tasks so UI handlers return at once.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using BacktestOptimizePanel.TableItems;
using BacktestOptimizePanel.ViewControllers;
using EmulatorBasedHelper.CustomRequests;
using SimulationEnvironmentControls.Models;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using TradingPlatform.PresentationLayer.Renderers.Table;

namespace BacktestOptimizePanel
{
    /// <summary>
    /// Panel plugin whose state is split between per-instance fields and two static services. The
    /// per-instance fields are settings objects, view controllers and tables. The static services
    /// hand out a results holder and an optimization manager per strategy. The holder and manager
    /// bound here are the ones fetched for currentStrategyInfo. Each strategy switch and Dispose
    /// frees them with that same key, so the field and the bound pair must change together.
    /// </summary>
    public sealed class BacktestOptimizePanel : Plugin
    {
        /// <summary>
        /// Define constants values
        /// </summary>
        #region Constants

        private const string HTML_ID_NEW_BACKTEST_SPEED_CONTROLS = "new_backtest_speed_controls";

        /// <summary>
        /// Container that receives the Toggle from the show-settings button and the
        /// backtester/optimizer CSS classes from the mode switcher.
        /// </summary>
        private const string HTML_ID_ALL_SETTINGS_CONTAINER = "all_settings_container";
        private const string HTML_ID_START_BACKTEST = "start_backtest";
        /// <summary>
        /// Constant interpolation, so the id is fixed at compile time as the start id followed by
        /// ":button". UpdateDebugButton sets this element's width so the start and debug buttons
        /// fit side by side.
        /// </summary>
        private const string HTML_ID_START_BACKTEST_BTN = $"{HTML_ID_START_BACKTEST}:button";
        /// <summary>
        /// The classes are swapped relative to the mode names. Backtest mode removes the backtester
        /// class and adds the optimizer class; Optimize mode does the opposite.
        /// </summary>
        private const string CSS_CLASS_NAME_BACKTESTER = "backtester";
        private const string CSS_CLASS_NAME_OPTIMIZER = "optimizer";

        /// <summary>
        /// Item names under which the Settings getter stores each piece of state and the setter
        /// looks it up again with GetItemByName. Renaming any of them makes previously saved panels
        /// silently skip that piece on restore.
        /// </summary>
        private const string SETTINGS_NAME_SELECTED_STRATEGY = "SelectedStrategy";
        private const string SETTINGS_NAME_BACKTESTING_ENVIRONMENT = "SETTINGS_NAME_BACKTESTING_ENVIRONMENT";
        private const string SETTINGS_NAME_BACKTEST_STRATEGY_SETTINGS = "BackTestStrategySettings";
        private const string SETTINGS_NAME_OPTIMIZATION_MANAGER_SETTINGS = "SETTINGS_NAME_OPTIMIZATION_MANAGER_SETTINGS";
        private const string SETTINGS_NAME_OPTIMIZATION_VALUES_SETTINGS = "SETTINGS_NAME_OPTIMIZATION_VALUES_SETTINGS";
        private const string SETTINGS_NAME_OPTIMIZATION_TARGET_SETTINGS = "SETTINGS_NAME_OPTIMIZATION_TARGET_SETTINGS";
        private const string SETTINGS_NAME_BACKTESTING_PROCESSING_MODE = "SETTINGS_NAME_BACKTESTING_PROCESSING_MODE";
        private const string SETTINGS_NAME_LOGS_TABLE = "SETTINGS_NAME_LOGS_TABLE";
        private const string SETTINGS_NAME_METRICS_TABLE = "SETTINGS_NAME_METRICS_TABLE";
        private const string SETTINGS_NAME_BACKTESTING_RESULTS_TABLE = "SETTINGS_NAME_BACKTESTING_RESULTS_TABLE";

        #endregion

        /// <summary>
        /// Define variables and prperties fields
        /// </summary>
        #region Properties

        private ConsoleStartup.ConsoleStartupOptions existedConsoleStartupOptions;

        /// <summary>
        /// Write-only shared member. The "as" cast turns any object that is not
        /// ConsoleStartupOptions into null, which just hides the debug button. The debug click
        /// handler assigns null after starting a run, so each received set of options is used for
        /// at most one debug backtest.
        /// </summary>
        [SharedMember]
        public object ExistedConsoleStartupOptions
        {
            set
            {
                existedConsoleStartupOptions = value as ConsoleStartup.ConsoleStartupOptions;
                UpdateDebugButton();
            }
        }

        /// <summary>
        /// Assigned only in StrategyLookupViewController_ValueChanged. It is also the key passed to
        /// FreeService, so it must be replaced only after the old holder and manager have been
        /// released.
        /// </summary>
        private StrategyInfo currentStrategyInfo;

        /// <summary>
        /// Строка с общими данными о стратегии
        /// </summary>
        [SharedMember]
        public StrategyInfo CurrentStrategyInfo
        {
            get => currentStrategyInfo;
        }

        #region Conrols

        /// <summary>
        /// Each controller binds to an element of Window.Browser by id. Initialize creates and
        /// initializes them and attaches their events; Populate fills them later.
        /// </summary>
        private ButtonViewController emptyStrategyAddButtonViewController;
        private ButtonViewController showSettingsButtonViewController;
        private StrategyLookupViewController strategyLookupViewController;
        private RadioButtonSwitcherViewController modeSwitcherViewController;
        private LabelViewController progressStatusLabelViewController;
        private BactestingProcessViewController bactestingProcessViewController;
        private OptimizationProcessControlViewController optimizationProcessControlViewController;
        private BacktestingEnvironmentViewController backtestingEnvironmentViewController;
        private SettingsCollapserViewController strategyParametersViewController;
        private OptimizationParamersViewController optimizationParamersViewController;
        private OptimizationValuesAndTargetsViewController optimizationValuesAndTargetsViewController;
        private DropDownViewController backtestingProcessingModeDropDownViewController;
        private ButtonViewController startNewBacktestingButtonViewController;
        private ButtonViewController startDebugBacktestingButtonViewController;

        /// <summary>
        /// The three data tables are native controls laid over the browser grid. focusedTable
        /// remembers the last table whose cell was clicked so OnKeyDown can forward key presses to
        /// it; it stays null until the first click.
        /// </summary>
        private Table metricsTable;
        private Table logsTable;
        private Table bactestingResultTable;
        private Table focusedTable;

        #region Context menu items

        /// <summary>
        /// Kept as fields so BactestingResultTable_ContextMenuReady can enable or disable them each
        /// time the menu opens, depending on whether a result is selected.
        /// </summary>
        private NativeMenuItem addLiveNativeMenuItem;
        private NativeMenuItem applyEnvironmentSettingsNativeMenuItem;
        private NativeMenuItem applyStrategySettingsNativeMenuItem;
        private NativeMenuItem visualizeNativeMenuItem;
        private NativeMenuItem removeNativeMenuItem;

        #endregion

        /// <summary>
        /// Both splitters start hidden and become visible together with the tables once a strategy
        /// is selected. OnLayoutUpdated recomputes their margins.
        /// </summary>
        private INativeControl verticalSplitter;
        private INativeControl horizontalSplitter;

        #endregion

        /// <summary>
        /// Starts as default(OptimizerPanelMode) until the settings setter or the mode switcher
        /// changes it. Populate uses it to pre-select the matching radio item.
        /// </summary>
        private OptimizerPanelMode currentMode;
        private BacktestResultsHolder backtestResultsHolder;
        private BacktestingEnvironment backtestingEnvironment;
        private StrategySettingsBactestingWrapper strategySettings;
        private OptimizationSettings optimizationSettings;
        private OptimizationValues optimizationValues;
        private OptimizationTargetFunction optimizationTargetFunction;
        private OptimizationManager optimizationManager;
        private BacktestResult currentBacktestResult;
        /// <summary>
        /// Static, so every panel instance in the process asks the same two service objects for
        /// per-strategy holders and managers. Each GetHolderByKey made here is paired with a
        /// FreeService for the same strategy on strategy change or Dispose.
        /// </summary>
        private static readonly BacktestResultsService<BacktestResultsHolder> backtestResultsService;
        private static readonly BacktestResultsService<OptimizationManager> optimizationManagersService;
        /// <summary>
        /// Recreated on every change of CurrentBacktestResult so the background log fill for the
        /// previous result is signalled to stop.
        /// </summary>
        private CancellationTokenSource populateTableCancelationTokenSource;
        /// <summary>
        /// Two shared style instances for the visualization button cell. OnThemeChanged fills in
        /// their colours in place, and OnAsyncTimer moves each row's button between them.
        /// </summary>
        private TableItemStyle bactestingResultVisualizationActiveTableStyle;
        private TableItemStyle bactestingResultVisualizationNonActiveTableStyle;
        /// <summary>
        /// Set just before the panel closes itself after the user confirmed in
        /// Window_ClosingNative. It lets the second close pass through without asking again.
        /// </summary>
        private bool skipCloseCheck;

        /// <summary>
        /// The result whose logs and metrics are shown. Setting it rebinds the log stream, refills
        /// both tables and informs the process controller. Reading it is cheap and is done by the
        /// context menu, the metrics refresh and the add-live action.
        /// </summary>
        private BacktestResult CurrentBacktestResult
        {
            get => currentBacktestResult;
            set
            {
                // Reselecting the same result returns early. Otherwise the tables would be
                // cleared, refilled and subscribed to NewLog a second time.
                if (currentBacktestResult == value)
                {
                    return;
                }
                // Cancels the previous fill before a new one starts, so two background loops never
                // append rows to the logs table at once.
                if (populateTableCancelationTokenSource != null)
                {
                    populateTableCancelationTokenSource.Cancel();
                    populateTableCancelationTokenSource.Dispose();
                }
                populateTableCancelationTokenSource = new CancellationTokenSource();
                // The old result is unsubscribed before its rows are cleared, so logs it produces
                // later do not land in the table of the next result. Both tables are cleared only
                // when there was a previous result.
                if (currentBacktestResult != null)
                {
                    currentBacktestResult.NewLog -= BacktestResult_NewLog;
                    logsTable.ClearAll();
                    metricsTable.ClearAll();
                }
                currentBacktestResult = value;
                CancellationToken token = populateTableCancelationTokenSource.Token;
                if (currentBacktestResult != null)
                {
                    // Fills the logs table off the UI thread with drawing suspended. Example: a
                    // result with 2500 logs and RowsLimit 1000 adds only the last 1000, oldest
                    // first, then re-enables drawing and re-sorts once.
                    Task.Factory.StartNew(delegate
                    {
                        logsTable.SuspendDrawing = true;
                        // ToArray takes a snapshot, so logs arriving during the loop are not
                        // enumerated here; they come through the NewLog subscription below
                        // instead.
                        foreach (LoggerEvent item in currentBacktestResult.Logs.TakeLast(logsTable.RowsLimit).ToArray())
                        {
                            ColorLogRow(item, logsTable.AddItem(new StrategyLogsTableItem(item)));
                            // Checked after each row, so a newer selection stops this fill within
                            // one row. The token passed to StartNew only prevents the task from
                            // starting if it is already cancelled.
                            if (token.IsCancellationRequested)
                            {
                                return;
                            }
                        }
                        logsTable.SuspendDrawing = false;
                        logsTable.Resort();
                    }, token);
                    // Subscribed right after the fill is scheduled, so live logs of a running
                    // backtest are appended as they arrive. Metrics are refreshed at once instead
                    // of waiting for the next timer tick.
                    currentBacktestResult.NewLog += BacktestResult_NewLog;
                    UpdateStrategyMetrics();
                }
                // Forwarded even when the value is null, so the process controller can follow the
                // selection or clear itself.
                bactestingProcessViewController.CurrentBacktestResult = currentBacktestResult;
            }
        }

        /// <summary>
        /// These log colours stay default(Color) until OnThemeChanged assigns them from the
        /// selected theme. ColorLogRow reads them for every log row.
        /// </summary>
        private Color LogsSystemForeColor { get; set; }

        private Color LogsTradingForeColor { get; set; }

        private Color LogsErrorForeColor { get; set; }

        private Color LogsTradingBackColor { get; set; }

        private Color LogsErrorBackColor { get; set; }

        #endregion

        /// <summary>
        /// Creates the shared services once per process, before any panel instance exists.
        /// </summary>
        static BacktestOptimizePanel()
        {
            backtestResultsService = new BacktestResultsService<BacktestResultsHolder>();
            optimizationManagersService = new BacktestResultsService<OptimizationManager>();
        }

        /// <summary>
        /// Support functions
        /// </summary>
        #region Support functions

        /// <summary>
        /// Второй этап инициализации.
        /// </summary>
        public override void Initialize()
        {
            // Builds the model objects first, because several view controllers receive them in
            // their constructors. Multi-account mode is turned off for the environment. A change
            // of symbols re-derives the strategy settings.
            base.Initialize();
            backtestingEnvironment = new BacktestingEnvironment();
            backtestingEnvironment.UseMultiAccounts = false;
            backtestingEnvironment.SymbolItemsChanged += BacktestingEnvironment_SymbolItemsChanged;
            strategySettings = new StrategySettingsBactestingWrapper();
            optimizationSettings = new OptimizationSettings();
            optimizationValues = new OptimizationValues();
            optimizationTargetFunction = new OptimizationTargetFunction();
            // Button shown in the "no strategy" block; it opens the strategy lookup plugin.
            emptyStrategyAddButtonViewController = new ButtonViewController(Window.Browser, $"noFoundBlock_add_strategy");
            emptyStrategyAddButtonViewController.Initialize();
            emptyStrategyAddButtonViewController.Click += EmptyStrategyAddButtonViewController_Click;
            // Toggle button that starts checked, so the settings column is treated as shown.
            // OnLayoutUpdated uses Checked to offset the tables by 365 pixels.
            showSettingsButtonViewController = new ButtonViewController(Window.Browser, "show_all_settings")
            {
                Behavior = ButtonViewControllerBehavior.Toggle,
                Checked = true
            };
            showSettingsButtonViewController.Initialize();
            showSettingsButtonViewController.Click += ShowSettingsButtonViewController_Click;
            strategyLookupViewController = new StrategyLookupViewController(Window.Browser, $"strategy_lookup");
            strategyLookupViewController.Initialize();
            strategyLookupViewController.ValueChanged += StrategyLookupViewController_ValueChanged;
            modeSwitcherViewController = new RadioButtonSwitcherViewController(Window.Browser, $"mode_switcher");
            modeSwitcherViewController.Initialize();
            // Each item carries the enum as its value. ModeSwitcherViewController_ValueChanged and
            // Populate match on that value.
            modeSwitcherViewController.Items = new List<SelectItem>()
            {
                new SelectItem("Backtest", OptimizerPanelMode.Backtest),
                new SelectItem("Optimize", OptimizerPanelMode.Optimize)
            };
            modeSwitcherViewController.ValueChanged += ModeSwitcherViewController_ValueChanged;
            progressStatusLabelViewController = new LabelViewController(Window.Browser, $"progress_status");
            progressStatusLabelViewController.Initialize();
            bactestingProcessViewController = new BactestingProcessViewController(Window.Browser);
            bactestingProcessViewController.Initialize();
            optimizationProcessControlViewController = new OptimizationProcessControlViewController(Window.Browser);
            optimizationProcessControlViewController.Initialize();
            // Only Start is handled here. Pause and stop live inside the controller through the
            // manager it receives in StrategyLookupViewController_ValueChanged.
            optimizationProcessControlViewController.Start += OptimizationProcessControlViewController_Start;
            backtestingEnvironmentViewController = new BacktestingEnvironmentViewController(Window.Browser, backtestingEnvironment);
            backtestingEnvironmentViewController.Initialize();
            strategyParametersViewController = new SettingsCollapserViewController(Window.Browser, $"strategy_settings", strategySettings);
            strategyParametersViewController.Initialize();
            optimizationParamersViewController = new OptimizationParamersViewController(Window.Browser, $"optimization_parameters", optimizationSettings);
            optimizationParamersViewController.Initialize();
            // Receives the same strategySettings instance as the parameters controller, so both
            // see the same strategy parameters.
            optimizationValuesAndTargetsViewController = new OptimizationValuesAndTargetsViewController(Window.Browser, strategySettings, optimizationValues, optimizationTargetFunction);
            optimizationValuesAndTargetsViewController.Initialize();
            backtestingProcessingModeDropDownViewController = new DropDownViewController(Window.Browser, $"processing_mode");
            backtestingProcessingModeDropDownViewController.Initialize();
            // Order matters: the first item, Speed control, is the fallback Populate selects when
            // nothing is restored. GetBactestingIteractionOptions maps each value to run options.
            backtestingProcessingModeDropDownViewController.Items = new List<ComboItem>()
            {
                new ComboItem("Speed control", BacktestingProcessingMode.SpeedControl),
                new ComboItem("Step by step", BacktestingProcessingMode.StepByStep),
                new ComboItem("Background", BacktestingProcessingMode.Background)
            };
            startNewBacktestingButtonViewController = new ButtonViewController(Window.Browser, HTML_ID_START_BACKTEST);
            startNewBacktestingButtonViewController.Initialize();
            startNewBacktestingButtonViewController.Click += StartNewBacktestingButtonViewController_Click;
            startDebugBacktestingButtonViewController = new ButtonViewController(Window.Browser, $"start_debug_backtest");
            startDebugBacktestingButtonViewController.Initialize();
            startDebugBacktestingButtonViewController.Click += StartDebugBacktestingButtonViewController_Click;
            // Lets the panel veto closing while an optimization or backtests are still running.
            Window.ClosingNative += Window_ClosingNative;
            // Four rows with fixed heights 0 and 50, then an auto row, then 50, and three columns
            // of 50, auto and 50. The browser spans the whole grid below. The native tables and
            // splitters are placed over it by row, column and margins.
            Window.ReinitializeGridStructure(new NativeGridDefinition()
            {
                Rows = new List<NativeGridItemDefinitionDefinition>
                {
                    new NativeGridItemDefinitionDefinition(autoSize: false, size: 0),
                    new NativeGridItemDefinitionDefinition(autoSize: false, size: 50),
                    new NativeGridItemDefinitionDefinition(autoSize: true, size: 100),
                    new NativeGridItemDefinitionDefinition(autoSize: false, size: 50)
                },
                Columns = new List<NativeGridItemDefinitionDefinition>
                {
                    new NativeGridItemDefinitionDefinition(autoSize: false, size: 50),
                    new NativeGridItemDefinitionDefinition(autoSize: true, size: 100),
                    new NativeGridItemDefinitionDefinition(autoSize: false, size: 50)
                }
            });
            Window.Browser.Layout.Row = 0;
            Window.Browser.Layout.RowSpan = 4;
            Window.Browser.Layout.Column = 0;
            Window.Browser.Layout.ColumnSpan = 3;
            // Metrics table in row 3, column 0, sitting next to the logs table. AddToEnd keeps
            // metrics in the order UpdateStrategyMetrics first adds them.
            metricsTable = new Table(Window);
            metricsTable.Initialize(new MetricsTableItem(), null);
            metricsTable.AddToEnd = true;
            metricsTable.Layout.Visible = false;
            metricsTable.Layout.Row = 3;
            metricsTable.Layout.ColumnSpan = 1;
            metricsTable.UseSticking = true;
            metricsTable.HeaderContextMenuReady += ShowHeaderContextMenu;
            metricsTable.ContextMenuReady += ShowContextMenu;
            metricsTable.TableFilterMenuReady += ShowFilterMenu;
            // Each table's settings entry opens the shared settings screen with that table as the
            // customizable object.
            metricsTable.OnSettingsContextMenuClick += delegate
            {
                ShowTableSettings(metricsTable, loc._("Metrics settings"));
            };
            metricsTable.CellClicked += ChangeFocusedTable;
            // Left-right splitter between metrics and logs in row 3, column 1. The top margin is
            // replaced by OnLayoutUpdated once the layout updates.
            verticalSplitter = Window.CreateSplitterControl(NativeSplitterType.LeftRight);
            verticalSplitter.Layout.Visible = false;
            verticalSplitter.Layout.Row = 3;
            verticalSplitter.Layout.Column = 1;
            verticalSplitter.Layout.Margin = new NativeThickness(0.0, 30.0, 0.0, 0.0);
            logsTable = new Table(Window);
            logsTable.Initialize(new StrategyLogsTableItem(), null);
            // Default cap of 1000 log rows. The settings setter replaces it from MaxLogsCount, and
            // the background fill uses it to decide how many past logs to load.
            logsTable.RowsLimit = 1000;
            logsTable.Layout.Visible = false;
            logsTable.Layout.Row = 3;
            logsTable.Layout.Column = 2;
            logsTable.Layout.ColumnSpan = 2;
            logsTable.UseSticking = true;
            logsTable.HeaderContextMenuReady += ShowHeaderContextMenu;
            logsTable.ContextMenuReady += ShowContextMenu;
            logsTable.TableFilterMenuReady += ShowFilterMenu;
            logsTable.UseVisibleRowsForRowsLimit = false;
            logsTable.OnSettingsContextMenuClick += delegate
            {
                ShowTableSettings(logsTable, loc._("Logs settings"));
            };
            logsTable.CellClicked += ChangeFocusedTable;
            // Top-bottom splitter in row 2 between the results table above and the metrics/logs
            // pair below.
            horizontalSplitter = Window.CreateSplitterControl(NativeSplitterType.TopBottom);
            horizontalSplitter.Layout.Visible = false;
            horizontalSplitter.Layout.Row = 2;
            horizontalSplitter.Layout.ColumnSpan = 3;
            horizontalSplitter.Layout.Margin = new NativeThickness(338.0, 0.0, 3.0, 0.0);
            // Results table in row 1 across all columns. Selection, edit and button events drive
            // the current result, the comment cell and the per-row visualize and remove buttons.
            bactestingResultTable = new Table(Window);
            bactestingResultTable.Initialize(new BacktestResultTableItem(), null);
            bactestingResultTable.Layout.Visible = false;
            bactestingResultTable.Layout.Row = 1;
            bactestingResultTable.Layout.ColumnSpan = 3;
            bactestingResultTable.UseSticking = true;
            bactestingResultTable.HeaderContextMenuReady += ShowHeaderContextMenu;
            bactestingResultTable.ContextMenuReady += BactestingResultTable_ContextMenuReady;
            bactestingResultTable.TableFilterMenuReady += ShowFilterMenu;
            bactestingResultTable.AfterEditItem += BactestingResultTable_AfterEditItem;
            bactestingResultTable.AfterButtonItem += BactestingResultTable_AfterButtonItem;
            bactestingResultTable.SelectionChanged += BactestingResultTable_SelectionChanged;
            bactestingResultTable.OnSettingsContextMenuClick += delegate
            {
                ShowTableSettings(bactestingResultTable, loc._("Backtesting results settings"));
            };
            bactestingResultTable.CellClicked += ChangeFocusedTable;
            // Delete key uses the same confirmed removal as the "Remove selected" menu item.
            bactestingResultTable.DeletePressed += BactestingResultTableRemoveSelectedRows;
            // The menu items read currentBacktestResult at click time, not at menu-open time.
            bactestingResultTable.ContextMenuItems.Add(addLiveNativeMenuItem = new NativeMenuItem
            {
                Text = loc._("Add live strategy with same parameters"),
                Action = delegate
                {
                    if (currentBacktestResult != null)
                    {
                        // Creates a live strategy with the result's strategy info, then assigns
                        // the result's stored settings to it. This runs on a background task so
                        // the menu closes at once.
                        Task.Run(delegate
                        {
                            Core.Instance.Strategies.CreateStrategy(currentBacktestResult.StrategyInfo).Settings = currentBacktestResult.StrategySettings;
                        });
                    }
                }
            });
            bactestingResultTable.ContextMenuItems.Add(new NativeMenuSeparator());
            // Copies the result's environment into the panel's environment, then repopulates its
            // view so the restored values appear.
            bactestingResultTable.ContextMenuItems.Add(applyEnvironmentSettingsNativeMenuItem = new NativeMenuItem
            {
                Text = loc._("Apply environment settings"),
                Action = delegate
                {
                    if (currentBacktestResult != null)
                    {
                        backtestingEnvironment.Settings = currentBacktestResult.EnvironmentSettings;
                        backtestingEnvironmentViewController.Populate();
                    }
                }
            });
            // Same as above for the strategy parameters. Settings pasted here go into the wrapper
            // shared with the optimization values controller.
            bactestingResultTable.ContextMenuItems.Add(applyStrategySettingsNativeMenuItem = new NativeMenuItem
            {
                Text = loc._("Apply strategy settings"),
                Action = delegate
                {
                    if (currentBacktestResult != null)
                    {
                        strategySettings.Settings = currentBacktestResult.StrategySettings;
                        strategyParametersViewController.Populate();
                    }
                }
            });
            // No action of its own; BactestingResultTable_ContextMenuReady attaches the submenu
            // from the selected result's interaction each time.
            bactestingResultTable.ContextMenuItems.Add(visualizeNativeMenuItem = new NativeMenuItem
            {
                Text = loc._("Visualize")
            });
            bactestingResultTable.ContextMenuItems.Add(removeNativeMenuItem = new NativeMenuItem
            {
                Text = loc._("Remove selected"),
                Action = delegate
                {
                    BactestingResultTableRemoveSelectedRows();
                }
            });
            bactestingResultTable.ContextMenuItems.Add(new NativeMenuSeparator());
            // Asks for confirmation, then removes every result of the current strategy from the
            // holder on a background task.
            bactestingResultTable.ContextMenuItems.Add(new NativeMenuItem
            {
                Text = loc._("Remove all"),
                Action = delegate
                {
                    Application.Instance.Notifications.ShowMessageBox(new MessageBoxParameters
                    {
                        Buttons = MessageBoxButton.YesNo,
                        Message = loc._("Are you sure you want to remove all backtesting results?"),
                        Callback = delegate(MessageBoxResult result)
                        {
                            if (result == MessageBoxResult.Yes)
                            {
                                _ = Task.Factory.StartNew(delegate
                                {
                                    // ToList snapshots the results first, so RemoveResult changing
                                    // the holder's collection does not disturb the enumeration.
                                    backtestResultsHolder.Results.ToList().ForEach(delegate(BacktestResult item)
                                    {
                                        backtestResultsHolder.RemoveResult(item);
                                    });
                                });
                            }
                        }
                    }, base.ID);
                }
            });
            bactestingResultVisualizationActiveTableStyle = new TableItemStyle();
            bactestingResultVisualizationNonActiveTableStyle = new TableItemStyle();
            // Global event from the strategies registry; Dispose unsubscribes it so a closed panel
            // is not kept alive by it.
            Core.Instance.Strategies.ScriptUpdated += Strategies_ScriptUpdated;
        }

        /// <summary>
        /// Загружаем данные в инициализированные компоненты пользовательского интерфейса.
        /// </summary>
        /// <param name="args">Передаем в метод словарь с данными</param>
        public override void Populate(PluginParameters args = null)
        {
            // Called after Initialize. It accepts optional parameters that pre-select a strategy,
            // override its settings and pass console startup options.
            base.Populate(args);
            backtestingEnvironment.RefreshSymbols();
            emptyStrategyAddButtonViewController.Populate();
            showSettingsButtonViewController.Populate();
            // A ScriptKey parameter selects by exact key. Otherwise a StrategyKey string selects
            // the first strategy whose key text contains it; for example "Avg" would match the
            // first key whose text includes "Avg". No match leaves the selection null.
            if (args?.GetParam("ScriptKey") is ScriptKey strategyScriptKey)
            {
                strategyLookupViewController.SelectedScriptInfo = Core.Instance.Strategies.All.FirstOrDefault((StrategyInfo s) => s.Key == strategyScriptKey);
            }
            else if (args?.GetParam("StrategyKey") is string strategyKey)
            {
                strategyLookupViewController.SelectedScriptInfo = Core.Instance.Strategies.All.FirstOrDefault((StrategyInfo x) => ((object)x.Key).ToString().Contains(strategyKey));
            }
            strategyLookupViewController.Populate();
            modeSwitcherViewController.Populate();
            // Picks the radio item whose value equals currentMode and falls back to the first
            // item, Backtest, when nothing matches.
            modeSwitcherViewController.SelectedItem = modeSwitcherViewController.Items.FirstOrDefault((SelectItem x) => (OptimizerPanelMode)x.Value == currentMode) ?? modeSwitcherViewController.Items.FirstOrDefault();
            progressStatusLabelViewController.Populate();
            // Clears any leftover optimization progress text.
            progressStatusLabelViewController.Text = string.Empty;
            bactestingProcessViewController.Populate();
            optimizationProcessControlViewController.Populate();
            backtestingEnvironmentViewController.Populate();
            // Parameter settings are applied before the strategy parameters view is populated, so
            // the view shows them.
            if (args?.GetParam("StrategySettings") is IList<SettingItem> strategySettingsValues)
            {
                strategySettings.Settings = strategySettingsValues;
            }
            strategyParametersViewController.Populate();
            optimizationParamersViewController.Populate();
            optimizationValuesAndTargetsViewController.Populate();
            backtestingProcessingModeDropDownViewController.Populate();
            // Chooses the first processing mode only when nothing is selected yet. Settings and
            // GetBactestingIteractionOptions dereference SelectedItem without a null check.
            _ = backtestingProcessingModeDropDownViewController.SelectedItem ?? (backtestingProcessingModeDropDownViewController.SelectedItem = backtestingProcessingModeDropDownViewController.Items.FirstOrDefault());
            startNewBacktestingButtonViewController.Populate();
            startDebugBacktestingButtonViewController.Populate();
            // The debug button is hidden by default. Passing console startup options goes through
            // the shared-member setter, which calls UpdateDebugButton and can show it again.
            startDebugBacktestingButtonViewController.Visible = false;
            if (args?.GetParam("ExistedConsoleStartupOptions") is object existedOptions)
            {
                ExistedConsoleStartupOptions = existedOptions;
            }
        }

        /// <summary>
        /// Обновляем макет.
        /// </summary>
        protected override void OnLayoutUpdated()
        {
            // Recomputes table and splitter margins from two states. The bottom is 50 when the
            // process controls are visible and 3 otherwise. The left offset is 365 when settings
            // are shown and 0 otherwise. Example: settings shown and Backtest mode gives metrics a
            // left margin of 368 and a bottom of 50.
            base.OnLayoutUpdated();
            // The null-conditional with "?? true" covers layout passes that happen before
            // Initialize has created the controllers; they are then treated as visible and
            // checked.
            int num = ((bactestingProcessViewController?.Visible ?? true) ? 50 : 3);
            int num2 = ((showSettingsButtonViewController?.Checked ?? true) ? (365) : 0);
            if (metricsTable != null)
            {
                metricsTable.Layout.Margin = new NativeThickness(num2 + 3, 0.0, 0.0, num);
            }
            if (verticalSplitter != null)
            {
                verticalSplitter.Layout.Margin = new NativeThickness(0.0, 3.0, 0.0, num);
            }
            if (logsTable != null)
            {
                logsTable.Layout.Margin = new NativeThickness(0.0, 0.0, 3.0, num);
            }
            if (bactestingResultTable != null)
            {
                // Results table margin is built on top of NonClientMargin, with the settings
                // offset on the left and 30 at the top.
                bactestingResultTable.Layout.Margin = NonClientMargin.Add(num2, 30.0, 0.0, 0.0);
            }
            if (horizontalSplitter != null)
            {
                horizontalSplitter.Layout.Margin = new NativeThickness(num2 + 3, 0.0, 3.0, 0.0);
            }
        }

        /// <summary>
        /// Освобождаем занимаемые ресурсы, отписываемся от событий.
        /// </summary>
        public override void Dispose()
        {
            // Stops any running log fill and detaches from the current result and global events
            // first. The shared holder and manager are freed with the key they were fetched under.
            if (populateTableCancelationTokenSource != null)
            {
                populateTableCancelationTokenSource.Cancel();
                populateTableCancelationTokenSource.Dispose();
            }
            if (currentBacktestResult != null)
            {
                currentBacktestResult.NewLog -= BacktestResult_NewLog;
            }
            Core.Instance.Strategies.ScriptUpdated -= Strategies_ScriptUpdated;
            if (optimizationManager != null)
            {
                optimizationManager.CurrentProgressUpdated -= OptimizationManager_CurrentProgressUpdated;
                optimizationManager.StateChanged -= OptimizationManager_StateChanged;
                optimizationManager.OptimizationInterruptionError -= OptimizationManager_OptimizationInterruptionError;
                optimizationManagersService.FreeService(currentStrategyInfo);
            }
            if (backtestResultsHolder != null)
            {
                backtestResultsHolder.NewResult -= BacktestResultsHolder_NewResult;
                backtestResultsHolder.ResultRemoved -= BacktestResultsHolder_ResultRemoved;
                backtestResultsService.FreeService(currentStrategyInfo);
            }
            // Handlers attached in Initialize are detached before each table is disposed.
            bactestingResultTable.HeaderContextMenuReady -= ShowHeaderContextMenu;
            bactestingResultTable.ContextMenuReady -= BactestingResultTable_ContextMenuReady;
            bactestingResultTable.TableFilterMenuReady -= ShowFilterMenu;
            bactestingResultTable.AfterEditItem -= BactestingResultTable_AfterEditItem;
            bactestingResultTable.AfterButtonItem -= BactestingResultTable_AfterButtonItem;
            bactestingResultTable.SelectionChanged -= BactestingResultTable_SelectionChanged;
            bactestingResultTable.CellClicked -= ChangeFocusedTable;
            bactestingResultTable.DeletePressed -= BactestingResultTableRemoveSelectedRows;
            bactestingResultTable.Dispose();
            metricsTable.HeaderContextMenuReady -= ShowHeaderContextMenu;
            metricsTable.ContextMenuReady -= ShowContextMenu;
            metricsTable.TableFilterMenuReady -= ShowFilterMenu;
            metricsTable.CellClicked -= ChangeFocusedTable;
            metricsTable.Dispose();
            logsTable.HeaderContextMenuReady -= ShowHeaderContextMenu;
            logsTable.ContextMenuReady -= ShowContextMenu;
            logsTable.TableFilterMenuReady -= ShowFilterMenu;
            logsTable.CellClicked -= ChangeFocusedTable;
            logsTable.Dispose();
            optimizationProcessControlViewController.Start -= OptimizationProcessControlViewController_Start;
            Window.ClosingNative -= Window_ClosingNative;
            base.Dispose();
        }

        /// <summary>
        /// Обрабатываем событие таймера.
        /// </summary>
        public override void OnAsyncTimer()
        {
            // Runs periodically. It ticks each table, refreshes the current result's metrics every
            // time, and keeps each row's visualization button style in sync with whether that
            // run's visualization is active.
            base.OnAsyncTimer();
            logsTable?.OnTickAsync();
            bactestingResultTable?.OnTickAsync();
            if (metricsTable != null)
            {
                UpdateStrategyMetrics();
                metricsTable.OnTickAsync();
            }
            // Any exception from the row loop is logged, not thrown, so one bad row does not stop
            // later timer ticks.
            try
            {
                bool flag = false;
                if (bactestingResultTable != null)
                {
                    foreach (TableRow row in bactestingResultTable.RowsArray)
                    {
                        // Only rows backed by a BacktestResult with an interaction are styled.
                        // Column 7 is the visualization button cell set up in
                        // AddBacktestResultTableItem.
                        if (row.item.DataObject is BacktestResult backtestResult && backtestResult.interaction != null)
                        {
                            TableItemStyle tableItemStyle = bactestingResultVisualizationNonActiveTableStyle;
                            if (backtestResult.interaction.IsVisualizationActive)
                            {
                                tableItemStyle = bactestingResultVisualizationActiveTableStyle;
                            }
                            // The style is swapped only when it differs, and the table is redrawn
                            // only if at least one row changed. A steady state therefore causes no
                            // redraw.
                            if (row.cells[7].QuickTableEditingInfo.CustomGlyphButtonStyle != tableItemStyle)
                            {
                                row.cells[7].QuickTableEditingInfo.CustomGlyphButtonStyle = tableItemStyle;
                                flag = true;
                            }
                        }
                    }
                    if (flag)
                    {
                        bactestingResultTable.BGIsDirty();
                    }
                }
            }
            catch (Exception exception)
            {
                Core.Instance.Loggers.Log(exception);
            }
        }

        /// <summary>
        /// Проверяем доступность всех необходимых символов для бэктестинга.
        /// </summary>
        /// <returns>Возвращаем зависимость символа от соединений.</returns>
        public override ConnectionDependency GetConnectionStateDependency()
        {
            // Collects the connections needed by each chosen symbol, skipping items with no
            // symbol, and removes duplicates. Example: two symbols from connection A and one from
            // B give [A, B], and the panel counts as available when one or more of them is up.
            List<string> list = new List<string>();
            foreach (SymbolItem symbolItem in backtestingEnvironment.SymbolItems)
            {
                if (symbolItem.Symbol != null)
                {
                    list.AddRange(symbolItem.Symbol.GetConnectionStateDependency().DependentConnectionsIds);
                }
            }
            return new ConnectionDependency
            {
                Behavior = ConnectionDependencyBehavior.OneOrMore,
                DependentConnectionsIds = list.Distinct().ToArray()
            };
        }

        /// <summary>
        /// Локализуем элементы интерфейса.
        /// </summary>
        public override void Localize()
        {
            // The "no data" texts are set after each table's own Localize so they follow the
            // current language.
            base.Localize();
            backtestingEnvironmentViewController.Localize();
            bactestingResultTable.Localize();
            bactestingResultTable.NoDataMessage = loc._("No backtest results yet");
            bactestingResultTable.NoDataComment = loc._("Start one and you will be able to manage it");
            metricsTable.Localize();
            metricsTable.NoDataMessage = loc._("Metrics for selected backtest result");
            logsTable.Localize();
            logsTable.NoDataMessage = loc._("Logs for selected backtest result");
        }

        /// <summary>
        /// Задаем настройки для контролов этого плагина
        /// </summary>
        public override IList<SettingItem> Settings
        {
            get
            {
                // Appends the panel's own items to the base settings. All except MaxLogsCount are
                // marked HideAlways, so they are stored but not shown to the user.
                IList<SettingItem> settings = base.Settings;
                // The mode is stored as its integer value and cast back to the enum in the setter.
                settings.Add(new SettingItemInteger("currentMode", (int)currentMode)
                {
                    VisibilityMode = VisibilityMode.HideAlways
                });
                // The strategy is stored as its key text. The setter finds it again with a
                // Contains match on the key text.
                if (currentStrategyInfo != null)
                {
                    settings.Add(new SettingItemString(SETTINGS_NAME_SELECTED_STRATEGY, ((ScriptInfo)currentStrategyInfo).Key.ToString())
                    {
                        VisibilityMode = VisibilityMode.HideAlways
                    });
                }
                settings.Add(new SettingItemGroup(SETTINGS_NAME_BACKTESTING_ENVIRONMENT, backtestingEnvironment.Settings)
                {
                    VisibilityMode = VisibilityMode.HideAlways
                });
                if (strategySettings != null)
                {
                    settings.Add(new SettingItemGroup(SETTINGS_NAME_BACKTEST_STRATEGY_SETTINGS, strategySettings.Settings)
                    {
                        VisibilityMode = VisibilityMode.HideAlways
                    });
                }
                // Optimization settings are written only once a manager exists, that is after a
                // strategy has been selected.
                if (optimizationManager != null)
                {
                    settings.Add(new SettingItemGroup(SETTINGS_NAME_OPTIMIZATION_MANAGER_SETTINGS, optimizationSettings.Settings)
                    {
                        VisibilityMode = VisibilityMode.HideAlways
                    });
                }
                if (optimizationValues != null)
                {
                    settings.Add(new SettingItemGroup(SETTINGS_NAME_OPTIMIZATION_VALUES_SETTINGS, optimizationValues.Settings)
                    {
                        VisibilityMode = VisibilityMode.HideAlways
                    });
                }
                if (optimizationTargetFunction != null)
                {
                    settings.Add(new SettingItemGroup(SETTINGS_NAME_OPTIMIZATION_TARGET_SETTINGS, optimizationTargetFunction.Settings)
                    {
                        VisibilityMode = VisibilityMode.HideAlways
                    });
                }
                // The one user-visible item added here. It is bounded to 10 through 10,000,000
                // rows and restored into logsTable.RowsLimit.
                settings.Add(new SettingItemInteger("MaxLogsCount", logsTable.RowsLimit)
                {
                    Text = loc._("Max logs count"),
                    Increment = 1,
                    Minimum = 10,
                    Maximum = 10000000
                });
                // Stored as the enum's integer value and matched back against the drop-down items
                // in the setter.
                settings.Add(new SettingItemInteger(SETTINGS_NAME_BACKTESTING_PROCESSING_MODE, (int)backtestingProcessingModeDropDownViewController.SelectedItem.Value)
                {
                    VisibilityMode = VisibilityMode.HideAlways
                });
                if (logsTable != null)
                {
                    settings.Add(new SettingItemGroup(SETTINGS_NAME_LOGS_TABLE, logsTable.Settings)
                    {
                        VisibilityMode = VisibilityMode.HideAlways
                    });
                }
                if (metricsTable != null)
                {
                    settings.Add(new SettingItemGroup(SETTINGS_NAME_METRICS_TABLE, metricsTable.Settings)
                    {
                        VisibilityMode = VisibilityMode.HideAlways
                    });
                }
                if (bactestingResultTable != null)
                {
                    settings.Add(new SettingItemGroup(SETTINGS_NAME_BACKTESTING_RESULTS_TABLE, bactestingResultTable.Settings)
                    {
                        VisibilityMode = VisibilityMode.HideAlways
                    });
                }
                return settings;
            }
            set
            {
                // Base settings are applied in try/finally, so mode and log limit are still read
                // even if the base setter throws.
                try
                {
                    base.Settings = value;
                }
                catch (Exception exception)
                {
                    Core.Instance.Loggers.Log(exception);
                }
                finally
                {
                    if (value.GetItemByName("currentMode") is SettingItemInteger settingItemCurrentMode)
                    {
                        currentMode = (OptimizerPanelMode)(int)settingItemCurrentMode.Value;
                    }
                    if (value.GetItemByName("MaxLogsCount") is SettingItemInteger settingItemMaxLogsCount)
                    {
                        logsTable.RowsLimit = (int)settingItemMaxLogsCount.Value;
                    }
                }
                // Each later group has its own try/catch that logs failures. A malformed entry in
                // one group therefore does not stop the rest from being restored.
                try
                {
                    if (value.GetItemByName(SETTINGS_NAME_SELECTED_STRATEGY) is SettingItemString settingItemStrategySettings)
                    {
                        string settingsValue = settingItemStrategySettings.Value as string;
                        if (!string.IsNullOrEmpty(settingsValue))
                        {
                            // Matches by containment of the stored key text, the same rule
                            // Populate uses for the StrategyKey parameter.
                            strategyLookupViewController.SelectedScriptInfo = Core.Instance.Strategies.All.FirstOrDefault((StrategyInfo x) => ((object)x.Key).ToString().Contains(settingsValue));
                        }
                    }
                }
                catch (Exception exception2)
                {
                    Core.Instance.Loggers.Log(exception2);
                }
                try
                {
                    if (value.GetItemByName(SETTINGS_NAME_BACKTESTING_ENVIRONMENT) is SettingItemGroup settingItemBacktestingEnvironment)
                    {
                        // The environment is restored before the strategy settings, because
                        // ResetSettings below derives the settings from this environment and the
                        // selected strategy.
                        backtestingEnvironment.Settings = (List<SettingItem>)settingItemBacktestingEnvironment.Value;
                    }
                }
                catch (Exception exception3)
                {
                    Core.Instance.Loggers.Log(exception3);
                }
                try
                {
                    // Rebuilds the strategy settings for the current environment and strategy
                    // first, then overlays the saved values on top.
                    strategySettings.ResetSettings(backtestingEnvironment, strategyLookupViewController.SelectedScriptInfo);
                    if (value.GetItemByName(SETTINGS_NAME_BACKTEST_STRATEGY_SETTINGS) is SettingItemGroup settingItemStrategySettings)
                    {
                        strategySettings.Settings = (List<SettingItem>)settingItemStrategySettings.Value;
                    }
                }
                catch (Exception exception4)
                {
                    Core.Instance.Loggers.Log(exception4);
                }
                try
                {
                    if (value.GetItemByName(SETTINGS_NAME_OPTIMIZATION_MANAGER_SETTINGS) is SettingItemGroup settingItemOptimizationManagerSettingsValue)
                    {
                        optimizationSettings.Settings = (List<SettingItem>)settingItemOptimizationManagerSettingsValue.Value;
                    }
                }
                catch (Exception exception5)
                {
                    Core.Instance.Loggers.Log(exception5);
                }
                try
                {
                    if (value.GetItemByName(SETTINGS_NAME_OPTIMIZATION_VALUES_SETTINGS) is SettingItemGroup settingItemOptimizationValuesSettings)
                    {
                        optimizationValues.Settings = (List<SettingItem>)settingItemOptimizationValuesSettings.Value;
                    }
                }
                catch (Exception exception6)
                {
                    Core.Instance.Loggers.Log(exception6);
                }
                try
                {
                    if (value.GetItemByName(SETTINGS_NAME_OPTIMIZATION_TARGET_SETTINGS) is SettingItemGroup settingItemOptimizationTargetSettings)
                    {
                        optimizationTargetFunction.Settings = (List<SettingItem>)settingItemOptimizationTargetSettings.Value;
                    }
                }
                catch (Exception exception7)
                {
                    Core.Instance.Loggers.Log(exception7);
                }
                // This block has no try/catch, so an exception here stops the remaining table
                // settings from being restored.
                SettingItem itemByName = value.GetItemByName(SETTINGS_NAME_BACKTESTING_PROCESSING_MODE);
                if (itemByName is SettingItemInteger speedSettingItem)
                {
                    // Compares each drop-down value with the saved integer cast back to the enum.
                    // If none matches, SelectedItem becomes null.
                    backtestingProcessingModeDropDownViewController.SelectedItem = backtestingProcessingModeDropDownViewController.Items.FirstOrDefault((ComboItem x) => x.Value.CompareTo((BacktestingProcessingMode)(int)speedSettingItem.Value) == 0);
                }
                try
                {
                    // "?.Value is" is false when the item is missing or not a list, so absent
                    // table settings leave the table unchanged.
                    if (logsTable != null && value.GetItemByName(SETTINGS_NAME_LOGS_TABLE)?.Value is IList<SettingItem> tableSettings)
                    {
                        logsTable.Settings = tableSettings;
                    }
                }
                catch (Exception exception8)
                {
                    Core.Instance.Loggers.Log(exception8);
                }
                try
                {
                    if (metricsTable != null && value.GetItemByName(SETTINGS_NAME_METRICS_TABLE)?.Value is IList<SettingItem> tableSettings2)
                    {
                        metricsTable.Settings = tableSettings2;
                    }
                }
                catch (Exception exception9)
                {
                    Core.Instance.Loggers.Log(exception9);
                }
                try
                {
                    if (bactestingResultTable != null && value.GetItemByName(SETTINGS_NAME_BACKTESTING_RESULTS_TABLE)?.Value is IList<SettingItem> backtestsSettings)
                    {
                        bactestingResultTable.Settings = backtestsSettings;
                    }
                }
                catch (Exception exception10)
                {
                    Core.Instance.Loggers.Log(exception10);
                }
            }
        }


        /// <summary>
        /// Обновить цвета таблиц при смене темы
        /// </summary>
        public override void OnThemeChanged()
        {
            // Recomputes the log colours and visualization styles from the selected theme. Rows
            // added later pick up the new colours.
            base.OnThemeChanged();
            LogsErrorForeColor = Application.Instance.Themes.SelectedTheme.DangerColor;
            LogsSystemForeColor = Application.Instance.Themes.SelectedTheme.InfoColor;
            LogsTradingForeColor = Application.Instance.Themes.SelectedTheme.SuccessColor;
            // Alpha 50 out of 255 gives trading and error rows a faint tint, roughly 20% opacity,
            // behind readable text.
            LogsTradingBackColor = Color.FromArgb(50, Application.Instance.Themes.SelectedTheme.SuccessColor);
            LogsErrorBackColor = Color.FromArgb(50, Application.Instance.Themes.SelectedTheme.DangerColor);
            // The style objects are updated in place, so every cell already pointing at them shows
            // the new colours at the next redraw.
            if (bactestingResultVisualizationActiveTableStyle != null)
            {
                bactestingResultVisualizationActiveTableStyle.FontDisabled = Application.Instance.Themes.SelectedTheme.SuccessColor;
                bactestingResultVisualizationActiveTableStyle.FontHovered = Application.Instance.Themes.SelectedTheme.SuccessHoverColor;
                bactestingResultVisualizationActiveTableStyle.FontNormal = Application.Instance.Themes.SelectedTheme.SuccessColor;
                bactestingResultVisualizationActiveTableStyle.SelectedFontDisabled = Application.Instance.Themes.SelectedTheme.SuccessColor;
                bactestingResultVisualizationActiveTableStyle.SelectedFontHovered = Application.Instance.Themes.SelectedTheme.SuccessHoverColor;
                bactestingResultVisualizationActiveTableStyle.SelectedFontNormal = Application.Instance.Themes.SelectedTheme.SuccessColor;
            }
            if (bactestingResultVisualizationNonActiveTableStyle != null)
            {
                bactestingResultVisualizationNonActiveTableStyle.FontDisabled = Application.Instance.Themes.SelectedTheme.SecondaryTextColor;
                bactestingResultVisualizationNonActiveTableStyle.FontHovered = Application.Instance.Themes.SelectedTheme.ActiveTextColor;
                bactestingResultVisualizationNonActiveTableStyle.FontNormal = Application.Instance.Themes.SelectedTheme.PrimaryTextColor;
                bactestingResultVisualizationNonActiveTableStyle.SelectedFontDisabled = Application.Instance.Themes.SelectedTheme.ContextMenuDisabledTextColor;
                bactestingResultVisualizationNonActiveTableStyle.SelectedFontHovered = Application.Instance.Themes.SelectedTheme.ContextMenuTextColor;
                bactestingResultVisualizationNonActiveTableStyle.SelectedFontNormal = Application.Instance.Themes.SelectedTheme.ContextMenuTextColor;
            }
            logsTable.OnThemeChanged();
        }

        private void Window_ClosingNative(NativeCancelEventArgs obj)
        {
            // A close started from the confirmation callback below skips the checks.
            if (skipCloseCheck)
            {
                return;
            }
            // A running or paused optimization is checked first. If it applies, the
            // running-backtest question is not asked.
            if (optimizationManager != null && (optimizationManager.State == OptimizationState.Processing || optimizationManager.State == OptimizationState.Paused))
            {
                Application.Instance.Notifications.ShowMessageBox(new MessageBoxParameters
                {
                    Message = loc._("You have uncompleted optimization. If you close the panel, then optimization will be stopped (you can continue it later) and all uncompleted backtesting processes will be cancelled and they will not be included in the optimization result. Do you want to close the panel?"),
                    Buttons = MessageBoxButton.YesNo,
                    Callback = delegate(MessageBoxResult result)
                    {
                        if (result == MessageBoxResult.Yes)
                        {
                            // Sets the flag before closing, so this handler returns at once on the
                            // second close.
                            skipCloseCheck = true;
                            Window.Close();
                        }
                    }
                }, base.ID);
                // The close is cancelled right away; the message box only decides whether a second
                // close follows.
                obj.Cancel = true;
            }
            else if (backtestResultsHolder != null && backtestResultsHolder.Results.Any((BacktestResult x) => x.State == BacktestingState.Processing))
            {
                Application.Instance.Notifications.ShowMessageBox(new MessageBoxParameters
                {
                    Message = loc._("You have uncompleted backtesting processes. If you close the panel, then they will be cancelled. Do you want to close the panel?"),
                    Buttons = MessageBoxButton.YesNo,
                    Callback = delegate(MessageBoxResult result)
                    {
                        if (result == MessageBoxResult.Yes)
                        {
                            skipCloseCheck = true;
                            Window.Close();
                        }
                    }
                }, base.ID);
                obj.Cancel = true;
            }
        }

        /// <summary>
        /// Opens the strategy lookup plugin centred on this window. It passes a callback that
        /// writes the picked strategy into the lookup controller.
        /// </summary>
        private void EmptyStrategyAddButtonViewController_Click(object sender, EventArgs e)
        {
            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
            {
                Name = "StrategiesLookupPlugin",
                Parameters = new PluginParameters("CALLBACK", new Action<StrategyInfo>(delegate(StrategyInfo arg)
                {
                    strategyLookupViewController.SelectedScriptInfo = arg;
                })).Add("WINDOW_POSITION_TYPE", NativeWindowDefaultPositionType.CenterParent)
            });
        }

        /// <summary>
        /// Sends the button's checked state to the settings container and adds or removes the
        /// "nosettings" class on the panel body. The layout is then recalculated because
        /// OnLayoutUpdated reads Checked.
        /// </summary>
        private void ShowSettingsButtonViewController_Click(object sender, EventArgs e)
        {
            Window.Browser.UpdateHtml(HTML_ID_ALL_SETTINGS_CONTAINER, HtmlAction.Toggle, showSettingsButtonViewController.Checked ? "true" : "false");
            if (showSettingsButtonViewController.Checked)
            {
                Window.Browser.UpdateHtml("panelBody", HtmlAction.AddClass, "nosettings");
            }
            else
            {
                Window.Browser.UpdateHtml("panelBody", HtmlAction.RemoveClass, "nosettings");
            }
            // Marshalled through Window.Invoke so the layout update runs on the window's thread.
            Window.Invoke(base.UpdateLayout);
        }

        /// <summary>
        /// Rebinds the whole panel to the newly chosen strategy. It shows the tables when a
        /// strategy is set, releases the old holder and manager, and fetches new ones. It reloads
        /// existing results and offers to resume an interrupted optimization.
        /// </summary>
        private void StrategyLookupViewController_ValueChanged(ViewController viewController)
        {
            Window.Browser.UpdateHtml("noFoundBlock", HtmlAction.Toggle, strategyLookupViewController.SelectedScriptInfo == null ? "true" : "false");
            INativeLayout layout = metricsTable.Layout;
            INativeLayout layout2 = logsTable.Layout;
            INativeLayout layout3 = bactestingResultTable.Layout;
            // Chained assignments set both splitters and all three tables to the same visibility:
            // visible when a strategy is selected.
            bool flag3 = (horizontalSplitter.Layout.Visible = (verticalSplitter.Layout.Visible = strategyLookupViewController.SelectedScriptInfo != null));
            bool flag2 = (layout3.Visible = flag3);
            bool flag = (layout2.Visible = flag2);
            layout.Visible = flag;
            // The old holder and manager are released while currentStrategyInfo still names the
            // old strategy, because FreeService is keyed by it.
            if (backtestResultsHolder != null)
            {
                backtestResultsHolder.NewResult -= BacktestResultsHolder_NewResult;
                backtestResultsHolder.ResultRemoved -= BacktestResultsHolder_ResultRemoved;
                backtestResultsService.FreeService(currentStrategyInfo);
            }
            if (optimizationManager != null)
            {
                optimizationManager.CurrentProgressUpdated -= OptimizationManager_CurrentProgressUpdated;
                optimizationManager.StateChanged -= OptimizationManager_StateChanged;
                optimizationManager.OptimizationInterruptionError -= OptimizationManager_OptimizationInterruptionError;
                optimizationManagersService.FreeService(currentStrategyInfo);
            }
            currentStrategyInfo = strategyLookupViewController.SelectedScriptInfo;
            // Strategy settings are rebuilt for the new strategy and current environment before
            // the parameters view is repopulated.
            strategySettings.ResetSettings(backtestingEnvironment, strategyLookupViewController.SelectedScriptInfo);
            strategyParametersViewController.Populate();
            // The table is cleared and refilled from the holder, so results that already exist for
            // this strategy are listed. Later additions and removals arrive through the two
            // events.
            backtestResultsHolder = backtestResultsService.GetHolderByKey(currentStrategyInfo);
            backtestResultsHolder.NewResult += BacktestResultsHolder_NewResult;
            backtestResultsHolder.ResultRemoved += BacktestResultsHolder_ResultRemoved;
            bactestingResultTable.ClearAll();
            foreach (BacktestResult item in backtestResultsHolder.Results)
            {
                AddBacktestResultTableItem(item);
            }
            // The manager is wired to the same holder, so results it produces show up in the
            // table.
            optimizationManager = optimizationManagersService.GetHolderByKey(currentStrategyInfo);
            optimizationManager.backtestResultsHolder = backtestResultsHolder;
            optimizationManager.CurrentProgressUpdated += OptimizationManager_CurrentProgressUpdated;
            optimizationManager.StateChanged += OptimizationManager_StateChanged;
            optimizationManager.OptimizationInterruptionError += OptimizationManager_OptimizationInterruptionError;
            // Available optimization targets depend on the strategy, so they are refreshed before
            // the values view is repopulated.
            optimizationTargetFunction.UpdateAvailableTargets(strategyLookupViewController.SelectedScriptInfo);
            optimizationValuesAndTargetsViewController.Populate();
            if (optimizationManager.HasDataToResumeOptimization)
            {
                Application.Instance.Notifications.ShowMessageBox(new MessageBoxParameters
                {
                    Buttons = MessageBoxButton.YesNo,
                    Message = "You have an unfinished optimization process. Do you want to continue one?",
                    Callback = delegate(MessageBoxResult result)
                    {
                        // The answer is handled on a background task. If resuming throws, the
                        // manager is stopped and the exception logged, so the panel does not stay
                        // in a half-resumed state.
                        _ = Task.Factory.StartNew(delegate
                        {
                            if (result == MessageBoxResult.Yes)
                            {
                                try
                                {
                                    optimizationManager.TryToResumeInteruptedOptimization();
                                }
                                catch (Exception e)
                                {
                                    optimizationManager.Stop();
                                    Core.Instance.Loggers.Log(e);
                                }
                            }
                        });
                    }
                }, base.ID);
            }
            // Hands the manager to the process controls, whose pause and stop act on it.
            optimizationProcessControlViewController.OptimizationManager = optimizationManager;
        }

        private void OptimizationProcessControlViewController_Start()
        {
            // Validation short-circuits, so errorText holds the message of the first check that
            // failed.
            if (backtestingEnvironment.IsValidParameters(out var errorText) && optimizationValues.IsValidParameters(out errorText) && optimizationTargetFunction.IsValidParameters(out errorText))
            {
                Task.Factory.StartNew(delegate
                {
                    // Starts the optimization on a background task with a new environment built
                    // from the panel's one, plus the current strategy, its settings and the three
                    // optimization objects.
                    optimizationManager.Start(new BacktestingEnvironment(backtestingEnvironment), strategyLookupViewController.SelectedScriptInfo, strategySettings.Settings, optimizationSettings, optimizationValues, optimizationTargetFunction);
                });
            }
            else
            {
                _ = Task.Factory.StartNew(delegate
                {
                    Application.Instance.Notifications.ShowMessageBox(new MessageBoxParameters
                    {
                        Buttons = MessageBoxButton.Ok,
                        Message = errorText
                    }, base.ID);
                });
            }
        }

        /// <summary>
        /// Holder events keep the results table in step with the holder. Removal matches rows by
        /// reference to the removed result.
        /// </summary>
        private void BacktestResultsHolder_NewResult(BacktestResult backtestResult)
        {
            AddBacktestResultTableItem(backtestResult);
        }

        private void BacktestResultsHolder_ResultRemoved(BacktestResult obj)
        {
            bactestingResultTable.RemoveTableItems((BacktestResultTableItem item) => item.DataObject == obj);
        }

        /// <summary>
        /// Progress text from the manager is shown as-is in the status label.
        /// </summary>
        private void OptimizationManager_CurrentProgressUpdated(string obj)
        {
            progressStatusLabelViewController.Text = obj;
        }

        /// <summary>
        /// Processing and Finalizing lock the optimization inputs. Any other state, including
        /// Paused, unlocks them.
        /// </summary>
        private void OptimizationManager_StateChanged(OptimizationState obj)
        {
            switch (obj)
            {
                case OptimizationState.Processing:
                case OptimizationState.Finalizing:
                    optimizationParamersViewController.Enabled = false;
                    optimizationValuesAndTargetsViewController.Enabled = false;
                    break;
                default:
                    optimizationParamersViewController.Enabled = true;
                    optimizationValuesAndTargetsViewController.Enabled = true;
                    break;
            }
        }

        /// <summary>
        /// The manager's message is passed through loc._ before being shown.
        /// </summary>
        private void OptimizationManager_OptimizationInterruptionError(string obj)
        {
            Application.Instance.Notifications.ShowMessageBox(new MessageBoxParameters
            {
                Buttons = MessageBoxButton.Ok,
                Message = loc._(obj)
            }, base.ID);
        }

        /// <summary>
        /// Switches which controls and CSS classes are active for Backtest or Optimize mode.
        /// Ignores selections whose value is not an OptimizerPanelMode.
        /// </summary>
        private void ModeSwitcherViewController_ValueChanged(ViewController viewController)
        {
            if (modeSwitcherViewController.SelectedItem?.Value is OptimizerPanelMode selectedMode)
            {
                currentMode = selectedMode;
                switch (currentMode)
                {
                    case OptimizerPanelMode.Backtest:
                        Window.Browser.UpdateHtml(HTML_ID_NEW_BACKTEST_SPEED_CONTROLS, HtmlAction.AddClass, "none");
                        startNewBacktestingButtonViewController.Visible = true;
                        // In Backtest mode the debug button's visibility depends on whether
                        // console startup options are present; UpdateDebugButton decides.
                        UpdateDebugButton();
                        bactestingProcessViewController.Visible = true;
                        Window.Browser.UpdateHtml(HTML_ID_ALL_SETTINGS_CONTAINER, HtmlAction.RemoveClass, CSS_CLASS_NAME_BACKTESTER);
                        optimizationProcessControlViewController.Visible = false;
                        optimizationParamersViewController.Visible = false;
                        optimizationValuesAndTargetsViewController.Visible = false;
                        Window.Browser.UpdateHtml(HTML_ID_ALL_SETTINGS_CONTAINER, HtmlAction.AddClass, CSS_CLASS_NAME_OPTIMIZER);
                        break;
                    case OptimizerPanelMode.Optimize:
                        Window.Browser.UpdateHtml(HTML_ID_NEW_BACKTEST_SPEED_CONTROLS, HtmlAction.RemoveClass, "none");
                        startNewBacktestingButtonViewController.Visible = false;
                        startDebugBacktestingButtonViewController.Visible = false;
                        bactestingProcessViewController.Visible = false;
                        Window.Browser.UpdateHtml(HTML_ID_ALL_SETTINGS_CONTAINER, HtmlAction.AddClass, CSS_CLASS_NAME_BACKTESTER);
                        optimizationProcessControlViewController.Visible = true;
                        optimizationParamersViewController.Visible = true;
                        optimizationValuesAndTargetsViewController.Visible = true;
                        Window.Browser.UpdateHtml(HTML_ID_ALL_SETTINGS_CONTAINER, HtmlAction.RemoveClass, CSS_CLASS_NAME_OPTIMIZER);
                        break;
                }
                // Process controls change visibility here, and OnLayoutUpdated reads it for the
                // bottom margin, so the layout is recalculated.
                Window.Invoke(base.UpdateLayout);
            }
        }

        /// <summary>
        /// Appends each live log of the current result and colours it by level.
        /// </summary>
        private void BacktestResult_NewLog(LoggerEvent loggerEvent)
        {
            ColorLogRow(loggerEvent, logsTable.AddItem(new StrategyLogsTableItem(loggerEvent)));
        }

        /// <summary>
        /// A symbol change can change the strategy's settings, so they are rebuilt and the view
        /// refreshed.
        /// </summary>
        private void BacktestingEnvironment_SymbolItemsChanged()
        {
            strategySettings.ResetSettings(backtestingEnvironment, strategyLookupViewController.SelectedScriptInfo);
            strategyParametersViewController.Populate();
        }

        /// <summary>
        /// Validates the environment, then creates a result with a new environment built from the
        /// current one and the options of the selected processing mode. It adds the result to the
        /// holder, selects its row and starts it on a background task.
        /// </summary>
        private void StartNewBacktestingButtonViewController_Click(object sender, EventArgs e)
        {
            if (backtestingEnvironment.IsValidParameters(out var errorText))
            {
                // Null console options make this an ordinary run, unlike the debug button.
                BacktestResult backtestResult = new BacktestResult(strategyLookupViewController.SelectedScriptInfo, strategySettings.Settings, new BacktestingEnvironment(backtestingEnvironment), GetBactestingIteractionOptions(), null);
                backtestResultsHolder.AddResult(backtestResult);
                // Selection is made by the new result's metadata id.
                bactestingResultTable.SelectRow(backtestResult.Metadata.Id);
                _ = Task.Factory.StartNew(delegate
                {
                    backtestResult.interaction.Start();
                });
            }
            else
            {
                _ = Task.Factory.StartNew(delegate
                {
                    Application.Instance.Notifications.ShowMessageBox(new MessageBoxParameters
                    {
                        Buttons = MessageBoxButton.Ok,
                        Message = "Incorrect environment settings:",
                        AdditionalErrorStrings = new List<string> { errorText }
                    }, base.ID);
                });
            }
        }

        /// <summary>
        /// Same as a normal start, but passes the stored console startup options.
        /// </summary>
        private void StartDebugBacktestingButtonViewController_Click(object sender, EventArgs e)
        {
            if (backtestingEnvironment.IsValidParameters(out var errorText))
            {
                BacktestResult backtestResult = new BacktestResult(strategyLookupViewController.SelectedScriptInfo, strategySettings.Settings, new BacktestingEnvironment(backtestingEnvironment), GetBactestingIteractionOptions(), existedConsoleStartupOptions);
                backtestResultsHolder.AddResult(backtestResult);
                bactestingResultTable.SelectRow(backtestResult.Metadata.Id);
                _ = Task.Factory.StartNew(delegate
                {
                    backtestResult.interaction.Start();
                });
                // Clears the options through the property, which also hides the debug button again
                // via UpdateDebugButton.
                ExistedConsoleStartupOptions = null;
            }
            else
            {
                _ = Task.Factory.StartNew(delegate
                {
                    Application.Instance.Notifications.ShowMessageBox(new MessageBoxParameters
                    {
                        Buttons = MessageBoxButton.Ok,
                        Message = "Incorrect environment settings:",
                        AdditionalErrorStrings = new List<string> { errorText }
                    }, base.ID);
                });
            }
        }

        /// <summary>
        /// Enables the row actions only when a result is selected and rebuilds the Visualize
        /// submenu from that result's interaction on each opening.
        /// </summary>
        private void BactestingResultTable_ContextMenuReady(NativeContextMenu obj)
        {
            if (CurrentBacktestResult == null)
            {
                addLiveNativeMenuItem.Enabled = false;
                applyEnvironmentSettingsNativeMenuItem.Enabled = false;
                applyStrategySettingsNativeMenuItem.Enabled = false;
                visualizeNativeMenuItem.Enabled = false;
                removeNativeMenuItem.Enabled = false;
            }
            else
            {
                addLiveNativeMenuItem.Enabled = true;
                applyEnvironmentSettingsNativeMenuItem.Enabled = true;
                applyStrategySettingsNativeMenuItem.Enabled = true;
                visualizeNativeMenuItem.Enabled = true;
                removeNativeMenuItem.Enabled = true;
                visualizeNativeMenuItem.Items = CurrentBacktestResult.interaction.GetVisualizationMenu().Items;
            }
            ShowContextMenu(obj);
        }

        /// <summary>
        /// Only the first selected row becomes current; with several rows selected the others do
        /// not affect logs or metrics.
        /// </summary>
        private void BactestingResultTable_SelectionChanged(object sender, EventArgs e)
        {
            CurrentBacktestResult = bactestingResultTable.SelectedItems.FirstOrDefault()?.DataObject as BacktestResult;
        }

        private void BactestingResultTable_AfterEditItem(object sender, TableItem item, int index, object value, int comboIndex)
        {
            // Column 5 is the comment cell configured in AddBacktestResultTableItem. Other edited
            // columns are ignored.
            if (index == 5)
            {
                if (!(item.DataObject is BacktestResult currentItemBacktestResult))
                {
                    return;
                }
                // The comment is saved to the result's metadata and the row refreshed to show it.
                currentItemBacktestResult.Metadata.Comment = value.ToString();
                currentItemBacktestResult.SaveMetadata();
                item.OnUpdate();
            }
        }

        private void BactestingResultTable_AfterButtonItem(TableItem item, int index)
        {
            if (!(item?.DataObject is BacktestResult currentItemBacktestResult))
            {
                return;
            }
            // Column 7 opens the visualization menu as a context menu plugin. Column 8 asks for
            // confirmation and then removes the result.
            switch (index)
            {
                case 7:
                    Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
                    {
                        Name = "ContextMenuPlugin",
                        Parameters = new PluginParameters().Add("PARAMETER", currentItemBacktestResult.interaction.GetVisualizationMenu())
                    });
                    break;
                case 8:
                    RemoveBacktestResult(currentItemBacktestResult);
                    break;
            }
        }

        /// <summary>
        /// Reacts only when the edited script is the selected strategy. A running, paused or
        /// finished optimization is stopped in the background, the user is told, and the updated
        /// script info is selected again.
        /// </summary>
        private void Strategies_ScriptUpdated(ScriptInfo scriptInfo, ScriptInfoEventArgs e)
        {
            if (strategyLookupViewController.SelectedScriptInfo == null)
            {
                return;
            }
            if (((ScriptInfo)strategyLookupViewController.SelectedScriptInfo).Key == scriptInfo.Key)
            {
                // Any state other than NotStarted counts as an optimization to stop.
                if (optimizationManager.State != OptimizationState.NotStarted)
                {
                    _ = Task.Factory.StartNew(delegate
                    {
                        optimizationManager.Stop();
                    });
                    Application.Instance.Notifications.ShowMessageBox(new MessageBoxParameters
                    {
                        Buttons = MessageBoxButton.Ok,
                        Message = loc._("Optimization process has been stopped, because strategy script has been modified.")
                    }, base.ID);
                }
                strategyLookupViewController.SelectedScriptInfo = scriptInfo as StrategyInfo;
            }
        }

        /// <summary>
        /// Adds a row and makes three cells interactive. Column 5 is a text box for the comment.
        /// Columns 7 and 8 are glyph buttons that BactestingResultTable_AfterButtonItem handles by
        /// index.
        /// </summary>
        private void AddBacktestResultTableItem(BacktestResult backtestResult)
        {
            TableRow tableRow = bactestingResultTable.AddItem(new BacktestResultTableItem(backtestResult));
            tableRow.cells[5].ReadOnly = false;
            // ApplyOnEachInput makes the comment editor report every keystroke rather than only
            // the final value.
            tableRow.cells[5].QuickTableEditingInfo = new TableEditingInfo
            {
                ControlType = ControlType.TextBox,
                Settings = new SettingItemString("Comment", "")
                {
                    ApplyOnEachInput = true
                }
            };
            tableRow.cells[7].ReadOnly = false;
            // Starts with the non-active style; OnAsyncTimer switches it once the run's
            // visualization becomes active.
            tableRow.cells[7].QuickTableEditingInfo = new TableEditingInfo
            {
                ControlType = ControlType.GlyphButton,
                OnlyImageForButton = true,
                ButtonGlyph = "\ue95b",
                CustomGlyphButtonStyle = bactestingResultVisualizationNonActiveTableStyle
            };
            tableRow.cells[8].ReadOnly = false;
            tableRow.cells[8].QuickTableEditingInfo = new TableEditingInfo
            {
                ControlType = ControlType.GlyphButton,
                OnlyImageForButton = true,
                ButtonGlyph = "\ue907"
            };
        }

        /// <summary>
        /// Merges the current result's metrics into the table by name. Example: a new name is added
        /// as a row, and an existing name such as a profit metric has its row updated in place, so
        /// rows are never duplicated.
        /// </summary>
        private void UpdateStrategyMetrics()
        {
            if (CurrentBacktestResult == null)
            {
                return;
            }
            List<StrategyMetric> strategyMetrics = CurrentBacktestResult.Metrics;
            // Snapshot of the existing metric rows taken once, before the loop adds any.
            List<MetricsTableItem> currentMetricTableItems = metricsTable.RowsArray.Select((TableRow x) => x.item).OfType<MetricsTableItem>().ToList();
            foreach (StrategyMetric metric in strategyMetrics)
            {
                MetricsTableItem metricTableItem = currentMetricTableItems.FirstOrDefault((MetricsTableItem i) => i.MetricName == metric.Name);
                if (metricTableItem == null)
                {
                    metricsTable.AddItem(new MetricsTableItem(metric));
                }
                else
                {
                    metricTableItem.UpdateMetric(metric);
                }
            }
            // One redraw after all updates instead of one per metric.
            metricsTable.UpdateAllItems();
        }

        /// <summary>
        /// Asks for confirmation, then removes the single result from the holder on a background
        /// task. The holder's ResultRemoved event removes the matching row.
        /// </summary>
        private void RemoveBacktestResult(BacktestResult backtestResult)
        {
            Application.Instance.Notifications.ShowMessageBox(new MessageBoxParameters
            {
                Buttons = MessageBoxButton.YesNo,
                Message = loc._("Are you sure you want to remove this backtesting result?"),
                Callback = delegate(MessageBoxResult result)
                {
                    if (result == MessageBoxResult.Yes)
                    {
                        _ = Task.Factory.StartNew(delegate
                        {
                            backtestResultsHolder.RemoveResult(backtestResult);
                        });
                    }
                }
            }, base.ID);
        }

        /// <summary>
        /// Maps the selected processing mode to run options. Step by step and Speed control are
        /// interactive; Background is not. Speed control starts at step 3 of the process
        /// controller's scale. A value outside the three modes throws.
        /// </summary>
        private BactestingIteractionOptions GetBactestingIteractionOptions()
        {
            // The drop-down value is cast to int and then to the enum before switching.
            return (BacktestingProcessingMode)(int)backtestingProcessingModeDropDownViewController.SelectedItem.Value switch
            {
                BacktestingProcessingMode.StepByStep => new BactestingIteractionOptions
                {
                    IsInteractive = true,
                    Speed = new SetHistoryPlayerSpeedRequest
                    {
                        HistoryPlayerSpeed = EmulatorBasedHelper.HistoryPlayerSpeed.DoOnce
                    }
                },
                BacktestingProcessingMode.SpeedControl => new BactestingIteractionOptions
                {
                    IsInteractive = true,
                    Speed = BactestingProcessViewController.ConvertStepToPlayerSpeed(3uL)
                },
                BacktestingProcessingMode.Background => new BactestingIteractionOptions
                {
                    IsInteractive = false,
                    Speed = new SetHistoryPlayerSpeedRequest
                    {
                        HistoryPlayerSpeed = EmulatorBasedHelper.HistoryPlayerSpeed.RealTime
                    }
                },
                _ => throw new Exception("Unknown BacktestingProcessingMode"),
            };
        }

        /// <summary>
        /// Shows the debug button only while console startup options are held. It narrows the start
        /// button to 162 pixels in that case and resets its style otherwise.
        /// </summary>
        private void UpdateDebugButton()
        {
            if (existedConsoleStartupOptions == null)
            {
                startDebugBacktestingButtonViewController.Visible = false;
                Window.Browser.UpdateHtml(HTML_ID_START_BACKTEST_BTN, HtmlAction.Style, string.Empty);
            }
            else
            {
                startDebugBacktestingButtonViewController.Visible = true;
                Window.Browser.UpdateHtml(HTML_ID_START_BACKTEST_BTN, HtmlAction.Style, "width: 162px;");
            }
        }

        /// <summary>
        /// Colours the message cell (index 1) by level. Trading and Error also tint the row
        /// background; System changes only the text colour. Other levels are left as they are, and
        /// null input is ignored.
        /// </summary>
        private void ColorLogRow(LoggerEvent loggerEvent, TableRow row)
        {
            if (loggerEvent == null || row == null)
            {
                return;
            }
            switch (loggerEvent.Type)
            {
                case LoggingLevel.Trading:
                    row.cells[1].ForeColor = LogsTradingForeColor;
                    row.BackColor = LogsTradingBackColor;
                    break;
                case LoggingLevel.System:
                    row.cells[1].ForeColor = LogsSystemForeColor;
                    break;
                case LoggingLevel.Error:
                    row.cells[1].ForeColor = LogsErrorForeColor;
                    row.BackColor = LogsErrorBackColor;
                    break;
            }
        }

        /// <summary>
        /// Opens the settings screen titled with the caption, passing the table itself as the
        /// object to customize.
        /// </summary>
        private static void ShowTableSettings(Table table, string caption)
        {
            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
            {
                Name = "SettingsScreenPlugin",
                Marker = caption,
                Parameters = new PluginParameters().Add("TITLE", caption).Add("ICUSTOMIZABLE", table)
            });
        }

        /// <summary>
        /// Records the table whose cell was clicked so OnKeyDown sends keys to it.
        /// </summary>
        private void ChangeFocusedTable(Table table, int columnIndex, int rowIndex)
        {
            focusedTable = table;
        }

        /// <summary>
        /// Asks for confirmation, then removes each selected row and its result on a background
        /// task.
        /// </summary>
        private void BactestingResultTableRemoveSelectedRows()
        {
            Application.Instance.Notifications.ShowMessageBox(new MessageBoxParameters
            {
                Buttons = MessageBoxButton.YesNo,
                Message = loc._("Are you sure you want to remove selected backtesting results?"),
                Callback = delegate(MessageBoxResult result)
                {
                    if (result == MessageBoxResult.Yes)
                    {
                        _ = Task.Factory.StartNew(delegate
                        {
                            // Selection is read after confirmation, so an empty selection at that
                            // point does nothing.
                            if (bactestingResultTable.SelectedItems.Count == 0)
                            {
                                return;
                            }

                            foreach (TableItem item in bactestingResultTable.SelectedItems)
                            {
                                if (item?.DataObject is BacktestResult backtestingResult)
                                {
                                    // Each row is removed by its item id and its result removed
                                    // from the holder.
                                    bactestingResultTable.RemoveItem(item.ItemId);
                                    backtestResultsHolder.RemoveResult(backtestingResult);
                                }
                            }
                        });
                    }
                }
            }, base.ID);
        }

        #endregion

        /// <summary>
        /// Get Info
        /// </summary>
        #region GetInfo

        public static PluginInfo GetInfo()
        {
            // Registration data for the panel. Manual creation by the user is allowed and settings
            // are enabled.
            return new PluginInfo
            {
                Name = nameof(BacktestOptimizePanel),
                Title = loc.key("Backtest & Optimize (Beta)"),
                Group = PluginGroup.Panels,
                ShortName = "BO",
                SortIndex = 60,
                AllowSettings = true,
                WindowParameters = new NativeWindowParameters(NativeWindowParameters.Panel)
                {
                    AllowsTransparency = false,
                    HeaderVisible = true,
                    AllowFullScreenButton = false
                },
                CustomProperties = new Dictionary<string, object> { { "ALLOW_MANUAL_CREATION", true } },
            };
        }

        /// <summary>
        /// Default window size is four unit widths by two unit heights.
        /// </summary>
        public override Size DefaultSize { get { return new Size(UnitSize.Width * 4, UnitSize.Height * 2); } }

        #endregion

        /// <summary>
        /// Forwards key presses to the last clicked table first, then to the base handling.
        /// </summary>
        public override void OnKeyDown(NativeKeyEventArgs ev)
        {
            focusedTable?.ProcessKeyDown(ev);
            base.OnKeyDown(ev);
        }
    }
}
