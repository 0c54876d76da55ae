/*
 * Runs a screen for managing historical symbols: a sidebar lists them by name, a table shows the
 * stored history of the selected one, and a task area lists the import and removal jobs started
 * here. Choosing a symbol goes through the SelectedHistoricalSymbol setter, which updates the
 * buttons and the task area and then rebuilds the table on a background task. Import, record and
 * remove actions open a setup dialog or a file picker; their callbacks create a history task for
 * the symbol captured when the action began, add it to a static per-symbol task store, and reload
 * the table when the task changes state. The Core events for added, updated and removed symbols
 * rebuild the sidebar.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.History.Storage;
using TradingPlatform.BusinessLayer.Loggers;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using TradingPlatform.PresentationLayer.Renderers.Table;
using HistoricalSymbolsManagerScreenPlugin.ViewControllers;

namespace HistoricalSymbolsManagerScreenPlugin
{
    public sealed partial class HistoricalSymbolsManagerScreenPlugin : Plugin
    {
        /// <summary>
        /// HTML element ids and a CSS class that SetPanelState switches between the symbol view and
        /// the empty "no symbols yet" view.
        /// </summary>
        private const string HTML_ID_PANEL = "panel";
        private const string HTML_ID_PANEL_NOT_FOUND = "notfound";
        private const string HTML_ID_PANEL_SIDEBAR = "panel_sidebar";
        private const string HTML_ID_PANEL_BODY = "panel_body";
        private const string CSS_NO_SYMBOLS_YET = "noSymbolsYet";

        /// <summary>
        /// Creates object with plugin description
        /// </summary>
        public static PluginInfo GetInfo() => new PluginInfo()
        {
            Name = nameof(HistoricalSymbolsManagerScreenPlugin),
            Title = loc.key("Historical symbols"),
            ShortName = "HiS",
            SortIndex = 60,
            Group = PluginGroup.Portfolio,
            HelpURL = "https://help.tradingdocs.example/portfolio-panels/historical-symbols",
            WindowParameters = new NativeWindowParameters(NativeWindowParameters.Screen)
            {
                ResizeMode = NativeResizeMode.NoResize,
                CachingBehavior = CachingBehavior.EnabledWithTimeout,
                HeaderVisible = true
            },
            CustomProperties = new Dictionary<string, object>()
            {
                { "ALLOW_MANUAL_CREATION", true }
            }
        };

        public override System.Drawing.Size DefaultSize => new System.Drawing.Size(720, 485);

        /// <summary>
        /// Menu shown under the import button; its three items each delegate to one of the import
        /// or record handlers below.
        /// </summary>
        private NativeContextMenu importHistoryActionsContextMenu;

        private ButtonViewController createHistoricalSymbolFromEmptyBlockButtonViewController;
        private ButtonViewController createHistoricalSymbolButtonViewController;
        private ButtonViewController improtHistoryButtonViewController;
        private ButtonViewController openSymbolSettingsButtonViewController;
        /// <summary>
        /// One view controller per sidebar entry, in name order; rebuilt from scratch by
        /// PopulateHistoricalInstruments and disposed by ClearHistoricalSymbolsControllers.
        /// </summary>
        private readonly List<HistoricalSymbolSelectorItemTemplateViewController> historicalSymbolsViewControllers;
        /// <summary>
        /// Cancels the previous history scan whenever PopulateTable starts a new one, so only the
        /// latest scan adds rows.
        /// </summary>
        private CancellationTokenSource getAvaliableHistoryCts;


        private HistoricalSymbol selectedHistoricalSymbol;
        /// <summary>
        /// Every change of selection goes through this setter; the settings and import buttons are
        /// enabled only while a symbol is selected, and the task area and the table are reloaded
        /// for the new value. Assigning null disables both buttons, and PopulateTable then returns
        /// at once.
        /// </summary>
        private HistoricalSymbol SelectedHistoricalSymbol
        {
            get => selectedHistoricalSymbol;
            set
            {
                selectedHistoricalSymbol = value;
                this.openSymbolSettingsButtonViewController.Enabled = this.improtHistoryButtonViewController.Enabled = (this.selectedHistoricalSymbol != null);
                this.importTasksContainerViewController.HistoricalSymbol = this.selectedHistoricalSymbol;
                this.importTasksContainerViewController.Populate();
                this.PopulateTable();
            }
        }

        private ImportTasksContainerViewController importTasksContainerViewController;

        private Table table;

        private NativeMenuItem openChartMenuItem;
        private NativeMenuItem removeSelectedHistoryMenuItem;

        private NativeMenuItem importFromFileMenuItem;
        private NativeMenuItem importFromSymbol;
        private NativeMenuItem menuItemRecordQuotes;


        private NativeMenuItem removeSelectedTimeRangeMenuItem;

        /// <summary>
        /// The sidebar list is created here, not in Initialize, so it exists before any call that
        /// clears it, Dispose included.
        /// </summary>
        public HistoricalSymbolsManagerScreenPlugin()
        {
            this.historicalSymbolsViewControllers = new List<HistoricalSymbolSelectorItemTemplateViewController>();
        }

        /// <summary>
        /// Prepares/initializes plugin
        /// </summary>
        public override void Initialize()
        {
            // Core symbol events are subscribed first; each one rebuilds the sidebar from
            // Core.Instance.HistoricalSymbols, and Dispose removes these same handlers.
            base.Initialize();

            Core.Instance.HistoricalSymbolAdded += Instance_HistoricalSymbolAdded;
            Core.Instance.HistoricalSymbolUpdated += Instance_HistoricalSymbolUpdated;
            Core.Instance.HistoricalSymbolRemoved += Instance_HistoricalSymbolRemoved;

            this.importFromFileMenuItem = new NativeMenuItem
            {
                Text = "Import from File",
                Action = (item) => ImportHistoryFormFileButtonViewController_Click(null, EventArgs.Empty),
            };
            this.importFromSymbol = new NativeMenuItem
            {
                Text = "Import from symbol",
                Action = (item) => ImportHistoryFormRealSymbolButtonViewController_Click(null, EventArgs.Empty),
            };
            this.menuItemRecordQuotes = new NativeMenuItem
            {
                Text = "Record real-time",
                Action = (item) => this.RecordQuotesButtonViewController_Click(null, EventArgs.Empty),
            };

            // The position is set here and set again from the mouse on each click of the import
            // button, so the menu opens where the user clicked.
            this.importHistoryActionsContextMenu = new NativeContextMenu()
            {
                MenuType = ContextMenuType.Regular,
                Position = this.Window.Mouse.Position,
                Items =
                    {
                        this.importFromFileMenuItem,
                        this.importFromSymbol,
                        this.menuItemRecordQuotes,
                    },
            };


            // Each button is bound to an HTML element by id and must be initialized before its
            // Click is wired. The empty-state button and the toolbar add button share one handler.
            this.createHistoricalSymbolFromEmptyBlockButtonViewController = new ButtonViewController(this.Window.Browser, "createFromEmptyBlock");
            this.createHistoricalSymbolFromEmptyBlockButtonViewController.Initialize();
            this.createHistoricalSymbolFromEmptyBlockButtonViewController.Click += CreateHistoricalSymbolButtonViewController_Click;

            this.createHistoricalSymbolButtonViewController = new ButtonViewController(this.Window.Browser, "add_historical_symbol");
            this.createHistoricalSymbolButtonViewController.Initialize();
            this.createHistoricalSymbolButtonViewController.Click += CreateHistoricalSymbolButtonViewController_Click;

            this.improtHistoryButtonViewController = new ButtonViewController(this.Window.Browser, "import_history");
            this.improtHistoryButtonViewController.Initialize();
            this.improtHistoryButtonViewController.Click += ImprotHistoryButtonViewController_Click;

            this.openSymbolSettingsButtonViewController = new ButtonViewController(this.Window.Browser, "historical_symbol_settings");
            this.openSymbolSettingsButtonViewController.Initialize();
            this.openSymbolSettingsButtonViewController.Click += OpenSymbolSettingsButtonViewController_Click;


            // The table is initialized with a blank row item as its template; filtering, sorting,
            // and group and header menus are turned off, so the row menu below is its only context
            // menu.
            this.table = new Table(this.Window);
            this.table.Initialize(new AvaliableHistoryDataTableItem());

            this.table.ContextMenuReady += this.ShowContextMenu;
            this.table.TableFilterMenuReady += this.ShowFilterMenu;

            this.table.DefaultExpandGroupRow = true;
            this.table.AllowFilter = false;
            this.table.AllowSorting = false;
            this.table.AllowGroupContextMenu = false;
            this.table.AllowHeaderContextMenu = false;

            this.openChartMenuItem = new NativeMenuItem { Text = loc._("Open chart"), Action = this.OpenChartMenuItemClick, ClickType = NativeMenuClickType.Single };
            this.removeSelectedHistoryMenuItem = new NativeMenuItem { Text = loc._("Remove selected history"), Action = this.RemoveSelectedMenuItemClick, ClickType = NativeMenuClickType.Single };
            // This item's text is set only here, not in Localize, unlike the other two row menu
            // items.
            this.removeSelectedTimeRangeMenuItem = new NativeMenuItem
            {
                Text = "Remove selected time range",
                Action = (item) => RemoveSelectedTimeRangeButtonViewController_Click(null, EventArgs.Empty),
            };

            this.table.ContextMenuItems.Clear();
            this.table.ContextMenuItems.Add(this.openChartMenuItem);
            this.table.ContextMenuItems.Add(this.removeSelectedHistoryMenuItem);
            this.table.ContextMenuItems.Add(this.removeSelectedTimeRangeMenuItem);

            // The task area renders into the "import_task_table" element and shows the tasks of
            // whatever HistoricalSymbol it was last given.
            this.importTasksContainerViewController = new ImportTasksContainerViewController(this.Window.Browser, "import_task_table");
            this.importTasksContainerViewController.Initialize();
        }

        /// <summary>
        /// Force update plugin content without reinitialization
        /// </summary>
        public override void Populate(PluginParameters args = null)
        {
            base.Populate(args);
            // Clearing the selection first resets the buttons and the task area before the sidebar
            // and the table are rebuilt.
            this.SelectedHistoricalSymbol = null;

            this.createHistoricalSymbolFromEmptyBlockButtonViewController.Populate();
            this.createHistoricalSymbolButtonViewController.Populate();
            this.openSymbolSettingsButtonViewController.Populate();
            // Set after Populate so the settings button stays disabled until a symbol is chosen.
            this.openSymbolSettingsButtonViewController.Enabled = false;
            this.PopulateHistoricalInstruments();
            this.PopulateTable();
            // Must follow PopulateHistoricalInstruments, since it reads the controller list that
            // call builds.
            this.SetPanelState();
        }

        /// <summary>
        /// Localization logic
        /// </summary>
        public override void Localize()
        {
            base.Localize();

            this.improtHistoryButtonViewController.Text = loc._("IMPORT HISTORY");
            this.improtHistoryButtonViewController.Tooltip = loc._("Import history into selected Historical Symbol from file or symbol from real connection");
            this.openChartMenuItem.Text = loc._("Open chart");
            this.removeSelectedHistoryMenuItem.Text = loc._("Remove selected history");

            this.createHistoricalSymbolButtonViewController.Tooltip = loc._("Create new Historical Symbol");
            this.openSymbolSettingsButtonViewController.Tooltip = loc._("Specify settings for selected Historical Symbol");

            this.importFromFileMenuItem.Text = loc._("Import from File");
            this.importFromSymbol.Text = loc._("Import from symbol");

            // Static captions are pushed into the HTML by element id; the table localizes its own
            // headers from the plugin folder.
            this.Window.Browser.UpdateHtml("symbols_label", HtmlAction.Content, loc._("Symbols"));
            this.Window.Browser.UpdateHtml("history_import_tasks_label", HtmlAction.Content, loc._("History import tasks"));
            this.Window.Browser.UpdateHtml("no_current_tasks_label", HtmlAction.Content, loc._("No current tasks"));

            this.createHistoricalSymbolFromEmptyBlockButtonViewController.Text = loc._("Create symbol").ToUpper();
            this.Window.Browser.UpdateHtml("no_data_caption", HtmlAction.Content, loc._("No symbols yet"));
            this.Window.Browser.UpdateHtml("no_data_text", HtmlAction.Content, loc._("Create one and it will instantly appear in your symbol lookup"));

            this.table?.Localize(this.PluginInfo.FolderName);
        }

        /// <summary>
        /// Disposes plugin's resources such as events subscription, timers and other
        /// </summary>
        public override void Dispose()
        {

            // Core events are detached first so no symbol event can reach the controllers disposed
            // below.
            Core.Instance.HistoricalSymbolAdded -= Instance_HistoricalSymbolAdded;
            Core.Instance.HistoricalSymbolUpdated -= Instance_HistoricalSymbolUpdated;
            Core.Instance.HistoricalSymbolRemoved -= Instance_HistoricalSymbolRemoved;

            this.ClearHistoricalSymbolsControllers();

            // Each button is unhooked before disposal; the null checks allow Dispose after an
            // Initialize that did not finish.
            if (this.createHistoricalSymbolFromEmptyBlockButtonViewController != null)
            {
                this.createHistoricalSymbolFromEmptyBlockButtonViewController.Click -= CreateHistoricalSymbolButtonViewController_Click;
                this.createHistoricalSymbolFromEmptyBlockButtonViewController.Dispose();
            }

            if (this.createHistoricalSymbolButtonViewController != null)
            {
                this.createHistoricalSymbolButtonViewController.Click -= CreateHistoricalSymbolButtonViewController_Click;
                this.createHistoricalSymbolButtonViewController.Dispose();
            }

            if (this.improtHistoryButtonViewController != null)
            {
                this.improtHistoryButtonViewController.Click -= ImprotHistoryButtonViewController_Click;
                this.improtHistoryButtonViewController.Dispose();
            }

            if (this.openSymbolSettingsButtonViewController != null)
            {
                this.openSymbolSettingsButtonViewController.Click -= OpenSymbolSettingsButtonViewController_Click;
                this.openSymbolSettingsButtonViewController.Dispose();
            }

            if (this.table != null)
            {
                this.table.ContextMenuReady -= this.ShowContextMenu;
                this.table.TableFilterMenuReady -= this.ShowFilterMenu;
                this.table.Dispose();
            }

            this.importTasksContainerViewController?.Dispose();

            base.Dispose();
        }

        /// <summary>
        /// Processes async timer event
        /// </summary>
        public override void OnAsyncTimer()
        {
            // The periodic tick is passed on to the table, which does its own asynchronous refresh
            // on it.
            base.OnAsyncTimer();
            this.table?.OnTickAsync();
        }

        #region Private methods

        protected override void OnLayoutUpdated()
        {
            base.OnLayoutUpdated();

            if (this.table != null)
            {
                // The table is positioned by adding fixed offsets to the window's non-client
                // margin.
                this.table.Layout.Margin = this.NonClientMargin.Add(left: 191, top: 49 + 0, right: 18, bottom: 190);
            }
        }

        /// <summary>
        /// Empties the HTML list, disposes the old controllers, then creates one controller per
        /// Core historical symbol sorted by name. The controller whose Id equals the selected
        /// symbol's is marked active; when nothing is selected, the condition holds for every
        /// symbol, so each controller is set active.
        /// </summary>
        private void PopulateHistoricalInstruments()
        {
            this.Window.Browser.UpdateHtml("historical_symbols_list", HtmlAction.Content, string.Empty);

            this.ClearHistoricalSymbolsControllers();
            foreach (var hSymbol in Core.Instance.HistoricalSymbols.OrderBy(x => x.Name))
            {
                var controller = new HistoricalSymbolSelectorItemTemplateViewController(this.Window.Browser, "historical_symbol", hSymbol);
                controller.Initialize();
                controller.Populate();
                controller.Selected += Controller_Click;
                this.historicalSymbolsViewControllers.Add(controller);

                if (this.SelectedHistoricalSymbol == null || this.SelectedHistoricalSymbol.Id == hSymbol.Id)
                {
                    controller.Active = true;
                }
            }
        }

        /// <summary>
        /// Builds one row per aggregation that has stored data, spanning from the earliest interval
        /// start to the latest interval end of that aggregation. For example, stored intervals
        /// 10:00–11:00 and 13:00–15:00 give a single row for 10:00–15:00, gap included. The scan
        /// runs on a background task, and the symbol is copied to a local so a later change of
        /// selection cannot alter the running scan.
        /// </summary>
        private void PopulateTable()
        {
            if (this.SelectedHistoricalSymbol == null)
            {
                return;
            }

            HistoricalSymbol hSymbol = this.SelectedHistoricalSymbol;

            // Cancelling the previous scan makes it return at its next check, and a return inside
            // the try also skips the row adding below, so a stale scan adds no rows.
            this.getAvaliableHistoryCts?.Cancel();
            this.getAvaliableHistoryCts = new CancellationTokenSource();
            CancellationToken token = this.getAvaliableHistoryCts.Token;

            // The token is also passed to StartNew, so a scan cancelled before it starts never
            // runs.
            Task.Factory.StartNew(() =>
            {
                var items = new List<AvaliableHistoryDataTableItem>();

                try
                {
                    this.table.NoDataComment = "Checking available history...";
                    this.table.ClearAll();

                    if (token.IsCancellationRequested)
                    {
                        return;
                    }

                    // The aggregations are copied to an array first, so the storage is not
                    // enumerated while intervals are being read for each one.
                    foreach (var aggregation in hSymbol.GetAllAvailableHistoryDescriptions().Select(x => x.Aggregation).ToArray())
                    {
                        if (token.IsCancellationRequested)
                        {
                            return;
                        }

                        var ranges = hSymbol.GetInfo(new HistoryDescription(hSymbol.Id, aggregation), HistoryStorageInfoScope.CachedAndLoaded).StoredIntervals;
                        // Aggregations with no stored intervals get no row.
                        if (ranges == null || ranges.Count == 0)
                        {
                            continue;
                        }

                        // The extremes start at their opposite limits so the first interval always
                        // replaces both.
                        DateTime dateTimeFrom = DateTime.MaxValue;
                        DateTime dateTimeTo = DateTime.MinValue;
                        foreach (var interval in ranges)
                        {
                            if (token.IsCancellationRequested)
                            {
                                return;
                            }

                            if (interval.From < dateTimeFrom)
                            {
                                dateTimeFrom = interval.From;
                            }

                            if (interval.To > dateTimeTo)
                            {
                                dateTimeTo = interval.To;
                            }
                        }

                        items.Add(new AvaliableHistoryDataTableItem(hSymbol, aggregation, new Interval<DateTime>(dateTimeFrom, dateTimeTo)));
                    }
                }
                catch (Exception ex)
                {
                    // Errors are logged and not rethrown; rows gathered before the failure are
                    // still added below.
                    Core.Instance.Loggers.Log(ex);
                }
                finally
                {
                    // Runs on every exit, including cancellation, so the "checking" text never
                    // stays on screen.
                    this.table.NoDataComment = "No data for this symbol";
                }

                foreach (var item in items)
                {
                    this.table.AddItem(item);
                }
            }, token);
        }

        protected override void ShowContextMenu(NativeContextMenu contextMenu)
        {
            // Open chart needs exactly one selected row, while removal works on any number of
            // rows.
            this.openChartMenuItem.Enabled = this.table.SelectedItems.Count == 1;
            this.removeSelectedHistoryMenuItem.Enabled = this.table.SelectedItems.Any();

            base.ShowContextMenu(contextMenu);
        }

        private void ClearHistoricalSymbolsControllers()
        {
            foreach (var controller in this.historicalSymbolsViewControllers)
            {
                controller.Selected -= Controller_Click;
                controller.Dispose();
            }

            this.historicalSymbolsViewControllers.Clear();
        }

        /// <summary>
        /// The new symbol is selected before the list is rebuilt, so the rebuild marks its
        /// controller active.
        /// </summary>
        private void Instance_HistoricalSymbolAdded(HistoricalSymbol obj)
        {
            this.SelectedHistoricalSymbol = obj;
            this.PopulateHistoricalInstruments();
            this.SetPanelState();
        }

        private void Instance_HistoricalSymbolUpdated(HistoricalSymbol obj)
        {
            this.PopulateHistoricalInstruments();
        }

        /// <summary>
        /// The removed symbol's tasks are dropped from the shared store by Id before the list is
        /// rebuilt. If the removed symbol was selected, the selection moves to the last symbol by
        /// name, and the last controller is activated; both lists are sorted by name, so the two
        /// match.
        /// </summary>
        private void Instance_HistoricalSymbolRemoved(HistoricalSymbol obj)
        {
            ImportTasksContainerViewController.TasksStorage.Remove(obj.Id);
            this.PopulateHistoricalInstruments();
            this.SetPanelState();

            if (this.SelectedHistoricalSymbol != null && this.SelectedHistoricalSymbol.Id == obj.Id)
            {
                this.SelectedHistoricalSymbol = Core.Instance.HistoricalSymbols.OrderBy(x => x.Name).LastOrDefault();
                var lastController = this.historicalSymbolsViewControllers.LastOrDefault();
                if (lastController != null)
                {
                    lastController.Active = true;
                }
            }
        }

        /// <summary>
        /// Selects the clicked symbol and deactivates every other sidebar controller; the sender is
        /// left as it is.
        /// </summary>
        private void Controller_Click(ViewController sender, HistoricalSymbol obj)
        {
            this.SelectedHistoricalSymbol = obj;
            foreach (var controller in this.historicalSymbolsViewControllers)
            {
                if (controller != sender)
                {
                    controller.Active = false;
                }
            }
        }

        /// <summary>
        /// Opens the settings screen without a symbol parameter; the Marker ties the opened screen
        /// to this panel.
        /// </summary>
        private void CreateHistoricalSymbolButtonViewController_Click(object sender, EventArgs e)
        {
            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin()
            {
                Name = "HistoricalSymbolSettinsScreenPlugin",
                Marker = this.ID,
            });
        }

        /// <summary>
        /// Same screen as symbol creation, but with the selected symbol passed as PARAMETER.
        /// </summary>
        private void OpenSymbolSettingsButtonViewController_Click(object sender, EventArgs e)
        {
            if (this.SelectedHistoricalSymbol == null)
            {
                return;
            }

            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin()
            {
                Name = "HistoricalSymbolSettinsScreenPlugin",
                Marker = this.ID,
                Parameters = new PluginParameters()
                .Add("PARAMETER", this.SelectedHistoricalSymbol),
            });
        }

        /// <summary>
        /// This menu goes through the same ShowContextMenu override, so the Enabled state of the
        /// row menu items is recomputed on each opening.
        /// </summary>
        private void ImprotHistoryButtonViewController_Click(object sender, EventArgs e)
        {
            this.importHistoryActionsContextMenu.Position = this.Window.Mouse.Position;
            this.ShowContextMenu(this.importHistoryActionsContextMenu);
        }

        /// <summary>
        /// Opens the task setup dialog preset to one-minute Last bars, with symbol selection on and
        /// history types filtered by symbol. The callback imports data from the chosen symbol into
        /// the historical symbol captured here, not into whatever is selected when the dialog
        /// closes.
        /// </summary>
        private void ImportHistoryFormRealSymbolButtonViewController_Click(object sender, EventArgs e)
        {
            HistoricalSymbol hSymbol = this.SelectedHistoricalSymbol;
            if (hSymbol == null)
            {
                return;
            }

            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin()
            {
                Name = "TaskSetupPlugin",
                Marker = this.ID,
                Parameters = new PluginParameters()
                    .Add("PARAMETER", new HistoryRequestParameters()
                    {
                        Aggregation = new HistoryAggregationTime(Period.MIN1, HistoryType.Last),
                    })
                    .Add("PARAMETER2", new[] { "Time", "Tick", "Tick bars", "Time statistics", "Volume profile" })
                    .Add("filterHistoryTypesBySymbol", true)
                    .Add("enabledSymbolSelection", true)
                    .Add("TITLE", loc._("Import history from symbol"))
                    .Add("CALLBACK", new Action<HistoryRequestParameters>((historyRequestParameters) =>
                    {
                        // The task is added to the store before it starts and is subscribed before
                        // Start, so the task area lists it and the first state change reloads the
                        // table.
                        var newImportHistoryTask = new ImportHistoryTask(new HistoryDataSymbolProvider(historyRequestParameters.Symbol, historyRequestParameters), hSymbol)
                        {
                            Description = "From symbol: " + GetHistoryTaskDescription(historyRequestParameters),
                        };
                        this.AddTask(hSymbol, newImportHistoryTask);

                        // The table is reloaded when the task enters Processing, Done or
                        // Cancelled. Other states leave the table unchanged.
                        newImportHistoryTask.TaskStateChanged += state =>
                        {
                            switch (state)
                            {
                                case HistoryTaskStateEnum.Processing:
                                case HistoryTaskStateEnum.Done:
                                case HistoryTaskStateEnum.Cancelled:
                                    this.PopulateTable();
                                    break;
                            }
                        };
                        newImportHistoryTask.Start();
                    })),
            });
        }

        /// <summary>
        /// Opens the task setup dialog locked to the selected symbol; the chosen aggregation and
        /// From–To range become a removal task, but only after the user confirms in a message box.
        /// </summary>
        private void RemoveSelectedTimeRangeButtonViewController_Click(object sender, EventArgs e)
        {
            HistoricalSymbol hSymbol = this.SelectedHistoricalSymbol;
            if (hSymbol == null)
            {
                return;
            }

            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin()
            {
                Name = "TaskSetupPlugin",
                Marker = this.ID,
                Parameters = new PluginParameters()
                    .Add("PARAMETER", new HistoryRequestParameters()
                    {
                        Aggregation = new HistoryAggregationTime(Period.MIN1, HistoryType.Last),
                        Symbol = hSymbol,
                    })
                    .Add("PARAMETER2", new[] { "Time", "Tick", "Tick bars", "Time statistics", "Volume profile" })
                    .Add("enabledSymbolSelection", false)
                    .Add("TITLE", loc._("Remove history time range"))
                    .Add("CALLBACK", new Action<HistoryRequestParameters>((historyRequestParameters) =>
                    {
                        // The range is removed from the symbol captured when the dialog opened,
                        // even if the selection has changed since.
                        if (hSymbol == null)
                        {
                            return;
                        }

                        var messageBoxParameters = new MessageBoxParameters()
                        {
                            Message = loc._("Do you really want to delete selected history time range?"),
                            Buttons = MessageBoxButton.YesNo,
                            Callback = (result) =>
                            {
                                if (result == MessageBoxResult.Yes)
                                {
                                    // A failure while creating or starting the removal task is
                                    // logged and not shown to the user.
                                    try
                                    {
                                        var removeHistoryTask = new RemoveHistoryTask(hSymbol, historyRequestParameters.Aggregation, new Interval<DateTime>(historyRequestParameters.FromTime, historyRequestParameters.ToTime));
                                        this.AddTask(hSymbol, removeHistoryTask);
                                        removeHistoryTask.TaskStateChanged += state =>
                                        {
                                            switch (state)
                                            {
                                                case HistoryTaskStateEnum.Processing:
                                                case HistoryTaskStateEnum.Done:
                                                case HistoryTaskStateEnum.Cancelled:
                                                    this.PopulateTable();
                                                    break;
                                            }
                                        };
                                        removeHistoryTask.Start();
                                    }
                                    catch (Exception ex)
                                    {
                                        Core.Instance.Loggers.Log(ex);
                                    }
                                }
                            }
                        };

                        Application.Instance.Notifications.ShowMessageBox(messageBoxParameters, "deleteHistoryTimeRange");
                    })),
            });
        }

        /// <summary>
        /// Asks for a CSV file; an empty or null path means the picker was cancelled. The path and
        /// the captured symbol go to the file import screen, whose callback returns a data provider
        /// for ImportFromFileCallBack.
        /// </summary>
        private void ImportHistoryFormFileButtonViewController_Click(object sender, EventArgs e)
        {
            HistoricalSymbol hSymbol = this.SelectedHistoricalSymbol;
            if (hSymbol == null)
            {
                return;
            }

            Application.Instance.SendCommand(new ApplicationCommandOpenFile()
            {
                Filter = "Comma-Separated Values(.csv) | *.csv",
                callBack = (string arg) =>
                {
                    if (string.IsNullOrEmpty(arg))
                    {
                        return;
                    }

                    Application.Instance.SendCommand(new ApplicationCommandOpenPlugin()
                    {
                        Name = "HistoryImportFromFileScreenPlugin",
                        Parameters = new PluginParameters("PARAMETER", arg)
                            .Add("SYMBOL", hSymbol)
                            .Add("CALLBACK", new Action<IHistoryDataProvider, Period, HistoryType>((provider, period, historyType) => this.ImportFromFileCallBack(provider, period, historyType, hSymbol))),
                    });
                },
                extensions = new List<string>() { ".csv" },
            });
        }

        /// <summary>
        /// Records live data into the selected symbol. The dialog defaults to tick Last data from
        /// five to ten minutes after now, and the custom validation throws, rejecting the input,
        /// when either the start or the stop time is earlier than the platform's current UTC time.
        /// </summary>
        private void RecordQuotesButtonViewController_Click(object value, EventArgs empty)
        {
            HistoricalSymbol hSymbol = this.SelectedHistoricalSymbol;
            if (hSymbol == null)
            {
                return;
            }

            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin()
            {
                Name = "TaskSetupPlugin",
                Marker = this.ID,
                Parameters = new PluginParameters()
                    .Add("PARAMETER", new HistoryRequestParameters
                    {
                        Aggregation = new HistoryAggregationTick(HistoryType.Last),
                        FromTime = DateTime.UtcNow.AddMinutes(5),
                        ToTime = DateTime.UtcNow.AddMinutes(10),
                    })
                    .Add("PARAMETER2", new[] { "Time", "Tick", "DOM by time", "DOM by ticks count", "Aggregated DOM" })
                    .Add("AddHistoricaSymbols", false)
                    .Add("CustomValidation", new Action<HistoryRequestParameters>((historyParameters) =>
                    {
                        if (historyParameters.FromTime < Core.Instance.TimeUtils.DateTimeUtcNow)
                        {
                            throw new Exception("'Start recording' parameter should be in the future.");
                        }

                        if (historyParameters.ToTime < Core.Instance.TimeUtils.DateTimeUtcNow)
                        {
                            throw new Exception("'Stop recording' parameter should be in the future.");
                        }
                    }))
                    .Add("TITLE", loc._("Record real-time"))
                    .Add("CALLBACK", new Action<HistoryRequestParameters>((historyRequestParameters) =>
                    {
                        // The realtime provider is built from the dialog's parameters alone; the
                        // target symbol is passed to the task.
                        var newImportHistoryTask = new ImportHistoryTask(new HistoryDataSymbolProviderRealtime(historyRequestParameters), hSymbol)
                        {
                            Description = "Record real-time: " + GetHistoryTaskDescription(historyRequestParameters),
                        };
                        this.AddTask(hSymbol, newImportHistoryTask);
                        newImportHistoryTask.TaskStateChanged += state =>
                        {
                            switch (state)
                            {
                                case HistoryTaskStateEnum.Processing:
                                case HistoryTaskStateEnum.Done:
                                case HistoryTaskStateEnum.Cancelled:
                                    this.PopulateTable();
                                    break;
                            }
                        };

                        newImportHistoryTask.Start();
                    })),
            });
        }

        /// <summary>
        /// Builds the task label from the source symbol, its connection name, the aggregation and
        /// the From–To range shown in the user's selected time zone; the request's Symbol and its
        /// Connection must be set.
        /// </summary>
        private static string GetHistoryTaskDescription(HistoryRequestParameters historyRequestParameters)
        {
            return $"{historyRequestParameters.Symbol} {historyRequestParameters.Symbol.Connection.Name},  {historyRequestParameters.Aggregation}, {Core.Instance.TimeUtils.GetFormatedDateTime(historyRequestParameters.FromTime.ToSelectedTimeZone())} - {Core.Instance.TimeUtils.GetFormatedDateTime(historyRequestParameters.ToTime.ToSelectedTimeZone())}";
        }

        /// <summary>
        /// Starts a file import task into the given symbol, with the same store entry and table
        /// reload on Processing, Done or Cancelled as the other tasks.
        /// </summary>
        private void ImportFromFileCallBack(IHistoryDataProvider historyDataProvider, Period period, HistoryType historyType, HistoricalSymbol hSymbol)
        {
            var newImportHistoryTask = new ImportHistoryTask(historyDataProvider, hSymbol)
            {
                Description = "From file",
            };
            this.AddTask(hSymbol, newImportHistoryTask);

            newImportHistoryTask.TaskStateChanged += state =>
            {
                switch (state)
                {
                    case HistoryTaskStateEnum.Processing:
                    case HistoryTaskStateEnum.Done:
                    case HistoryTaskStateEnum.Cancelled:
                        this.PopulateTable();
                        break;
                }
            };
            newImportHistoryTask.Start();
        }

        /// <summary>
        /// Deletes the history of the selected rows after a confirmation. The selection is read at
        /// click time, and each row becomes its own removal task over that row's aggregation and
        /// full From–To span; a failure on one row is logged and the remaining rows are still
        /// handled.
        /// </summary>
        private void RemoveSelectedMenuItemClick(NativeMenuItem item)
        {
            var selectedItems = this.table.SelectedItems;
            if (!selectedItems.Any())
            {
                return;
            }

            HistoricalSymbol hSymbol = this.SelectedHistoricalSymbol;
            if (hSymbol == null)
            {
                return;
            }

            MessageBoxParameters parameters = new MessageBoxParameters()
            {
                Message = loc._("Do you really want to delete selected history?"),
                Buttons = MessageBoxButton.YesNo,
                Callback = (result) =>
                {
                    if (result == MessageBoxResult.Yes)
                    {
                        foreach (AvaliableHistoryDataTableItem tableItem in selectedItems)
                        {
                            try
                            {
                                var removeHistoryTask = new RemoveHistoryTask(hSymbol, tableItem.Aggregation, tableItem.DateHistoryInterval);
                                this.AddTask(hSymbol, removeHistoryTask);
                                removeHistoryTask.TaskStateChanged += state =>
                                {
                                    switch (state)
                                    {
                                        case HistoryTaskStateEnum.Processing:
                                        case HistoryTaskStateEnum.Done:
                                        case HistoryTaskStateEnum.Cancelled:
                                            this.PopulateTable();
                                            break;
                                    }
                                };
                                removeHistoryTask.Start();
                            }
                            catch (Exception ex)
                            {
                                Core.Instance.Loggers.Log(ex);
                            }
                        }
                    }
                }
            };

            Application.Instance.Notifications.ShowMessageBox(parameters, "deleteHistory");
        }

        /// <summary>
        /// The task store is a static dictionary keyed by symbol Id, so it outlives this panel and
        /// is shared by every instance of it. A list is created on the first task for a symbol;
        /// later tasks are appended in order, and the task area is then redrawn.
        /// </summary>
        private void AddTask(HistoricalSymbol hSymbol, IHistoryProcessingTask newImportHistoryTask)
        {
            if (!ImportTasksContainerViewController.TasksStorage.TryGetValue(hSymbol.Id, out var tasks))
            {
                tasks = new List<IHistoryProcessingTask>();
                ImportTasksContainerViewController.TasksStorage[hSymbol.Id] = tasks;
            }

            tasks.Add(newImportHistoryTask);

            this.importTasksContainerViewController.Populate();
        }

        /// <summary>
        /// Shows the sidebar, the body and the table when at least one symbol controller exists;
        /// otherwise it hides them, shows the "not found" block and adds the empty-state CSS class
        /// to the panel.
        /// </summary>
        private void SetPanelState()
        {
            if (this.historicalSymbolsViewControllers.Any())
            {

                this.Window.Browser.UpdateHtml(HTML_ID_PANEL_NOT_FOUND, HtmlAction.StyleDisplay, "false");
                this.Window.Browser.UpdateHtml(HTML_ID_PANEL_SIDEBAR, HtmlAction.StyleDisplay, "true");
                this.Window.Browser.UpdateHtml(HTML_ID_PANEL_BODY, HtmlAction.StyleDisplay, "true");
                this.Window.Browser.UpdateHtml(HTML_ID_PANEL, HtmlAction.RemoveCssClass, CSS_NO_SYMBOLS_YET);
                this.table.Visible = true;

            }
            else
            {
                this.Window.Browser.UpdateHtml(HTML_ID_PANEL_NOT_FOUND, HtmlAction.StyleDisplay, "true");
                this.Window.Browser.UpdateHtml(HTML_ID_PANEL_SIDEBAR, HtmlAction.StyleDisplay, "false");
                this.Window.Browser.UpdateHtml(HTML_ID_PANEL_BODY, HtmlAction.StyleDisplay, "false");
                this.Window.Browser.UpdateHtml(HTML_ID_PANEL, HtmlAction.AddCssClass, CSS_NO_SYMBOLS_YET);
                this.table.Visible = false;
            }
        }
        #endregion
    }
}
