/*
 * Hosts a statistics matrix panel: the user picks symbols, the correlation plugin's loader fetches
 * their history, the matrix is computed, and the results are pushed into an HTML view through
 * JavaScript calls. Symbols come from the lookup plugin, saved symbol lists, drag and drop or
 * restored settings, and AddSymbols or Populate hands them to the loader. The loader's load
 * callback then feeds each history into the matrix. Toolbar buttons, dropdowns and the context
 * menu drive loading, clearing, reordering and the timeframe, range and algorithm parameters;
 * parameter changes pause refreshing and stop the running computation, then restart it when
 * symbols are present. The isStopping flag and a tick counter gate a periodic recompute from
 * OnAsyncTimer, and the Settings property saves and restores symbols, parameters and cell styles.
 */
namespace CorrelationMatrixPanel
{
    using System;
    using System.Collections.Generic;
    using System.Drawing;
    using System.Dynamic;
    using System.Linq;
    using System.Threading.Tasks;
    using global::CorrelationMatrixPanel.Model;
    using global::CorrelationMatrixPanel.Views;
    using Newtonsoft.Json;
    using StatMatrixPanel.Core;
    using StatMatrixPanel.Core.Algorithm;
    using StatMatrixPanel.PeriodManager;
    using StatMatrixPanel.Views;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.PresentationLayer.Exporting;
    using TradingPlatform.PresentationLayer.Plugins;
    using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
    using TradingPlatform.PresentationLayer.Renderers.Toolbar;
    using Range = StatMatrixPanel.PeriodManager.Range;

    /// <summary>
    /// Panel plugin which shows a statistics matrix for the selected symbols.
    /// </summary>
    public sealed class CorrelationMatrixPanel : Plugin
    {
        /// <summary>
        /// Backing value for IsToolbarShown; it starts true, so the toolbar counts as visible until
        /// settings or the context menu switch it off.
        /// </summary>
        private bool isToolbarShown = true;
        /// <summary>
        /// The same instance is handed to the CorrelationPlugin constructor, and Settings reads and
        /// writes its fonts and colours.
        /// </summary>
        private CellStyleHelper cellStyleHelper;
        private CorrelationPlugin correlationPlugin;
        private PeriodManager periodManager;

        private ButtonViewController addSymbolButtonViewController;
        private ButtonViewController priorityButtonViewController;
        private ButtonViewController removeButtonViewController;
        private ButtonViewController stopLoadingButtonViewController;
        private DropDownViewController rangeController;
        private DropDownViewController tfController;
        /// <summary>
        /// Symbols remembered for this panel. They are added as each history loads, pruned when a
        /// symbol is deleted, emptied by Clear all, replaced when settings are applied and queued
        /// in the loader again by Populate. The list also feeds the saved-lists menu and the
        /// connection dependency.
        /// </summary>
        private List<Symbol> sessionStoredSymbols;

        /// <summary>
        /// While true, OnAsyncTimer stops counting toward a refresh; StopUpdatingData sets it and
        /// only StartUpdatingData clears it again.
        /// </summary>
        private bool isStopping;
        /// <summary>
        /// Counts timer ticks while refreshing is not paused; at 20 a recompute starts and the
        /// count returns to zero.
        /// </summary>
        private int counter = 0;
        private DropDownViewController algorithmController;
        private ButtonViewController symbolsListsViewController;
        private SymbolListContextMenuManager symbolListContextMenuManager;

        /// <summary>
        /// Plugin info.
        /// </summary>
        public static PluginInfo GetInfo()
        {
            // Registers the panel under the name StatMatrixPanel with settings allowed, drops
            // accepted and the full screen button off; ALLOW_MANUAL_CREATION is passed to the
            // platform as a custom property.
            return new PluginInfo
            {
                Name = "StatMatrixPanel",
                Title = loc.key("Stat matrix"),
                Group = PluginGroup.Other,
                ShortName = "SMx",
                SortIndex = 10,
                AllowSettings = true,
                WindowParameters = new NativeWindowParameters(NativeWindowParameters.Panel)
                {
                    AllowFullScreenButton = false,
                    AllowDrop = true
                },
                CustomProperties = new Dictionary<string, object>
                {
                    { "ALLOW_MANUAL_CREATION", true }
                }
            };
        }

        /// <summary>
        /// Make sense only when panel has been inserted into dock.
        /// When true panel's toolbar contains button to close the panel.
        /// As soon you click it confirmation dialog is shown.
        /// </summary>
        private static bool ShowConfirmationOnClosePanel { get; set; } = false;

        /// <summary>
        /// Make sense only when panel has been inserted into dock.
        /// When true panel's toolbar contains button to close the panel.
        /// As soon you click it confirmation dialog is shown.
        /// </summary>
        public override bool UseCloseConfirmation
        {
            // Reads and writes a static property, so the close confirmation choice is shared by
            // every instance of this panel in the process rather than kept per panel.
            get => CorrelationMatrixPanel.ShowConfirmationOnClosePanel;
            set => CorrelationMatrixPanel.ShowConfirmationOnClosePanel = value;
        }

        /// <summary>
        /// Returns default size of the panel.
        /// </summary>
        public override Size DefaultSize => new Size(base.UnitSize.Width * 3, base.UnitSize.Height * 2);

        /// <inheritdoc />
        public override void Initialize()
        {
            base.Initialize();
            base.AllowDataExport = true;

            periodManager = new PeriodManager();
            this.sessionStoredSymbols = new List<Symbol>();
            this.symbolListContextMenuManager = new SymbolListContextMenuManager();
            this.symbolListContextMenuManager.OnAppendToWatchlistClick += this.SymbolListContextMenuManager_OnAppendToWatchlistClick;
            this.symbolListContextMenuManager.OnReplaceToWatchlistClick += this.SymbolListContextMenuManager_OnReplaceToWatchlistClick;
            this.cellStyleHelper = new CellStyleHelper();

            // The style helper is created first because the plugin receives it in its constructor.
            // The plugin is initialized before its Loader and TableView members are used for
            // subscriptions: load events drive the loading view and feed histories into the
            // matrix, and table events push cells and style changes to the page.
            this.correlationPlugin = new CorrelationPlugin(this.cellStyleHelper);
            this.correlationPlugin.Initialize();
            this.correlationPlugin.Loader.StartLoad += Loader_StartLoad;
            this.correlationPlugin.Loader.LoadCallBack += Loader_LoadCallBack;
            this.correlationPlugin.TableView.OnElementAddeds += this.TableView_OnElementAddeds;
            this.correlationPlugin.TableView.OnViewChanged += this.TableView_OnViewChanged;

            // Cell clicks and drag starts from the page element 'matrix' are routed to C#
            // handlers; the two script calls after them ask the page to raise those events under
            // the same names.
            this.Window.Browser.AddEventHandler("matrix", "onCellClick", this.HeatMapItem_Click);
            this.Window.Browser.AddEventHandler("matrix", "onCellDragStart", this.HeatMapItem_OnDragStart);
            this.Window.Browser.UpdateHtml(String.Empty, HtmlAction.DoInJavaScript, "SubscribeCellClick('matrix', 'onCellClick');");
            this.Window.Browser.UpdateHtml(String.Empty, HtmlAction.DoInJavaScript, "SubscribeCellDragStart('matrix', 'onCellDragStart');");

            // A right click on the main element opens the native context menu built in
            // OnMainContextMenu_Click.
            this.Window.Browser.AddEventHandler("main", "oncontextmenu", this.OnMainContextMenu_Click, true);

            // Each toolbar control is bound to an element id in the page, initialized and then
            // wired to its handler, so the ids have to match the page markup.
            this.addSymbolButtonViewController = new ButtonViewController(this.Window.Browser, "symbol_lookup");
            this.addSymbolButtonViewController.Initialize();
            this.addSymbolButtonViewController.Click += this.AddSymbolButtonViewController_Click;

            this.symbolsListsViewController = new ButtonViewController(this.Window.Browser, "symbols_lists");
            this.symbolsListsViewController.Initialize();
            this.symbolsListsViewController.Click += this.SymbolsListsViewController_Click;

            this.stopLoadingButtonViewController = new ButtonViewController(this.Window.Browser, "stop_loading");
            this.stopLoadingButtonViewController.Initialize();
            this.stopLoadingButtonViewController.Click += this.StopLoadingButtonViewController_Click;

            this.removeButtonViewController = new ButtonViewController(this.Window.Browser, "symbol_clear");
            this.removeButtonViewController.Initialize();
            this.removeButtonViewController.Click += this.RemoveButtonViewController_Click;

            this.priorityButtonViewController = new ButtonViewController(this.Window.Browser, "priority");
            this.priorityButtonViewController.Initialize();
            this.priorityButtonViewController.Click += this.PriorityButtonViewController_Click;

            // The dropdowns are only bound and wired here; Populate fills the timeframe and
            // algorithm items and TfController_ValueChanged fills the range items.
            this.rangeController = new DropDownViewController(this.Window.Browser, "range");
            this.rangeController.Initialize();
            this.rangeController.ValueChanged += this.RangeController_ValueChanged;

            this.algorithmController = new DropDownViewController(this.Window.Browser, "algorithm");
            this.algorithmController.Initialize();
            this.algorithmController.ValueChanged += this.AlgorithmController_ValueChanged;

            this.tfController = new DropDownViewController(this.Window.Browser, "tf");
            this.tfController.Initialize();
            this.tfController.ValueChanged += this.TfController_ValueChanged;
        }

        /// <summary>
        /// Stops the loader and any running computation and drops the symbols still waiting to
        /// load. If some columns already reached the matrix they are computed and shown; otherwise
        /// the empty view returns.
        /// </summary>
        private void StopLoadingButtonViewController_Click(object sender, EventArgs e)
        {
            this.correlationPlugin.Loader.Stop();
            this.correlationPlugin.Matrix.StopCompute();
            this.correlationPlugin.Loader.NonLoadedSymbols.Clear();

            if(this.correlationPlugin.Matrix.Columns.Any())
            {
                StartUpdatingData();
            }
            else
            {
                ShowNoDataView();
            }
        }

        private void TableView_OnElementAddeds(ColumnView column, RowView row, string matrixValuesPosition)
        {
            // Column and row views are serialized to JSON and placed literally into the AddItem
            // call together with the values position. The diagonal title is reapplied after each
            // addition so newly added diagonal cells carry the localized text as well.
            var columnJsonString = JsonConvert.SerializeObject(column);
            var rowJsonString = JsonConvert.SerializeObject(row);
            this.Window.Browser.UpdateHtml(String.Empty, HtmlAction.DoInJavaScript, $"AddItem({columnJsonString}, {rowJsonString}, '{matrixValuesPosition}')");
            this.SetLocalizedDiagonalTitle();
        }

        private void TableView_OnViewChanged(object sender, EventArgs args)
        {
            // Two senders are handled. A CellStyleHelper reports through CellStyleHelperEventArgs
            // flags which style group changed, and any other sender that is a TableView triggers a
            // full redraw. Several flags may be set at once, and each is handled in turn.
            var cellStyleHelper = sender as CellStyleHelper;
            if (cellStyleHelper != null)
            {
                // Style events without these flags carry nothing to apply and are ignored.
                if (!(args is CellStyleHelperEventArgs eventArgs))
                {
                    return;
                }

                // A heatmap change is applied by running the update path again, which resends all
                // cell data to the page.
                if (eventArgs.IsHeatmapChanged)
                {
                    this.StartUpdatingData();
                }

                if (eventArgs.IsHeaderChanged)
                {
                    this.UpdateTableHeaderStyle(cellStyleHelper.GetHeaderStyle());
                }

                if (eventArgs.IsActiveCellColor)
                {
                    // Colours are converted to CSS rgba strings and quoted into the script call,
                    // text colour first, then back colour.
                    this.Window.Browser.UpdateHtml(String.Empty, HtmlAction.DoInJavaScript, $"SetWorkingSelectedCellColor(" +
                        $"'{CellStyleHelper.ColorToRGBAForCSS(cellStyleHelper.ActiveCellColor.TextColor)}', " +
                        $"'{CellStyleHelper.ColorToRGBAForCSS(cellStyleHelper.ActiveCellColor.BackColor)}')");
                }

                if (eventArgs.IsDeleteCellColor)
                {
                    this.Window.Browser.UpdateHtml(String.Empty, HtmlAction.DoInJavaScript, $"SetDiagonalSelectedCellColor(" +
                        $"'{CellStyleHelper.ColorToRGBAForCSS(cellStyleHelper.DeleteCellColor.TextColor)}', " +
                        $"'{CellStyleHelper.ColorToRGBAForCSS(cellStyleHelper.DeleteCellColor.BackColor)}')");
                }
            }
            else
            {
                // A table change pauses refreshing, empties the page table, redraws the table
                // structure and restarts updating, in that order, so the page is rebuilt from an
                // empty table.
                if (sender is TableView tableView)
                {
                    this.StopUpdatingData();
                    this.Window.Browser.UpdateHtml(String.Empty, HtmlAction.DoInJavaScript, $"ClearTable();");

                    tableView.DrawTable();
                    this.StartUpdatingData();
                }
            }
        }

        /// <summary>
        /// Mirrors a dropdown as a checkable submenu. An item is checked only when both its title
        /// and its value match the selected item, so two items sharing a title but holding
        /// different values are told apart. Picking an item assigns its ComboItem tag back to the
        /// controller's SelectedItem.
        /// </summary>
        private IEnumerable<NativeMenuItem> GetNativeMenuItemsFromDropDownController(DropDownViewController controller)
        {
            List<NativeMenuItem> nativeMenuItems = new List<NativeMenuItem>();
            foreach (var item in controller.Items)
            {
                nativeMenuItems.Add(new NativeMenuItem
                {
                    IsCheckable = true,
                    Tag = item,
                    Text = item.Title,
                    Checked = item.Title.Equals(controller.SelectedItem.Title) && item.Value.CompareTo(controller.SelectedItem.Value) == 0,
                    Action = menuItem =>
                    {
                        controller.SelectedItem = menuItem.Tag as ComboItem;
                    },
                });
            }
            return nativeMenuItems;
        }

        private void OnMainContextMenu_Click(string elementId, object args)
        {
            // A fresh menu is built on every right click, so enabled states and check marks
            // reflect the current controls: Clear all follows the remove button and the algorithm
            // submenu follows the algorithm dropdown. Menu actions call the same handlers as the
            // toolbar.
            var menu = new NativeContextMenu
            {
                Items = new List<NativeMenuItem>
                {
                    new NativeMenuItem
                    {
                        Text = loc._("Add symbols"),
                        Action = item => this.AddSymbolButtonViewController_Click(this, new EventArgs()),
                        ClickType = NativeMenuClickType.LeftButton
                    },
                    new NativeMenuItem
                    {
                        Text = loc._("Clear all"),
                        Enabled = this.removeButtonViewController.Enabled,
                        Action = item => this.RemoveButtonViewController_Click(this, new EventArgs()),
                    },
                    new NativeMenuSeparator(),
                    new NativeMenuItem
                    {
                        Text = loc._("Aggregation "),
                        Items = this.GetNativeMenuItemsFromDropDownController(this.tfController).ToList()
                    },
                    new NativeMenuItem
                    {
                        Text = loc._("Range"),
                        Items = this.GetNativeMenuItemsFromDropDownController(this.rangeController).ToList()
                    },
                    new NativeMenuItem
                    {
                        Text = loc._("Algorythm"),
                        Enabled = this.algorithmController.Enabled,
                        Items = this.GetNativeMenuItemsFromDropDownController(this.algorithmController).ToList()
                    },
                    new NativeMenuSeparator(),
                    new NativeMenuItem
                    {
                        Text = loc._("Show/hide toolbar"),
                        Action = item => this.IsToolbarShown = !this.IsToolbarShown
                    },
                    new NativeMenuItem
                    {
                        Text = loc._("Settings"),
                        Action = item => this.ShowPanelSettings(),
                    }
                }
            };

            ShowContextMenu(menu);
        }

        private void HeatMapItem_Click(string elementId, object args)
        {
            // Only diagonal cells, where the column and row names match, act as delete buttons;
            // clicks on any other cell are ignored, as are payloads that are not an ExpandoObject.
            dynamic item = args as ExpandoObject;
            if (item == null)
            {
                return;
            }

            string columnName = item.columnName;
            string rowName = item.rowName;
            if (columnName != rowName)
            {
                return;
            }

            // Deletion runs only after the user answers Yes.
            Application.Instance.Notifications.ShowConfirmation($"Delete {columnName}?", messageBoxResult =>
            {
                if (messageBoxResult != MessageBoxResult.Yes)
                {
                    return;
                }

                // The index is taken before the symbol is removed from the loader and the matrix.
                // The page uses a position one higher than the zero-based index, e.g. a symbol at
                // column index 2 is removed as cell 3 and row 3. If the name is not found the
                // index is -1 and the page is left unchanged.
                int index = this.correlationPlugin.Matrix.Columns.FindIndex(c => c.Symbol.Name == columnName);
                this.correlationPlugin.Loader.RemoveSymbolByName(columnName);
                this.correlationPlugin.Matrix.RemoveHistoricalDataBySymbolName(columnName);

                if (index >= 0)
                {
                    this.Window.Browser.UpdateHtml(string.Empty, HtmlAction.DoInJavaScript, $"RemoveSymbol({{cellIndex: {index + 1}, rowIndex: {index + 1} }})");
                }

                // Dropping the symbol from session storage keeps it out of the saved-lists menu,
                // the connection dependency and the next Populate.
                this.sessionStoredSymbols.RemoveAll(i => i.Name == columnName);

                // With symbols left the matrix is recomputed; when the last one goes, the Clear
                // all path runs, which asks the user for a second confirmation.
                if (this.correlationPlugin.Loader.LoadedSymbols.Any())
                {
                    this.StartUpdatingData();
                }
                else
                {
                    RemoveButtonViewController_Click(null, null);
                }
            });
        }

        /// <summary>
        /// The column id from the page is resolved through Window.InvokeAsync, and the drag carries
        /// the matrix Column object itself. OnDragDrop ignores drops whose source is this panel, so
        /// dragging within the panel adds nothing. Exceptions raised while reading the payload are
        /// logged, not passed back to the browser event.
        /// </summary>
        private void HeatMapItem_OnDragStart(string elementId, object args)
        {
            try
            {
                dynamic item = args as ExpandoObject;
                if (item == null)
                {
                    return;
                }

                string columnId = item.columnId;

                this.Window.InvokeAsync<bool>(() =>
                {
                    var column = correlationPlugin.Matrix.Columns.Find(c => c.Id == columnId);
                    if (column != null)
                    {
                        DoDragDrop(new object[] { column });
                    }

                    return default;
                });
            }
            catch (Exception exception)
            {
                Core.Instance.Loggers.Log(exception);
            }
        }

        /// <summary>
        /// The toolbar clear passes no replacement list, so after confirmation the panel is only
        /// emptied.
        /// </summary>
        private void RemoveButtonViewController_Click(object sender, EventArgs e) => this.ClearAll(null);

        // The clear asks for confirmation; a replacing list is added only after the user agrees
        // and the old symbols have been cleared.
        private void ClearAll(SymbolList replacement)
        {
            Application.Instance.Notifications.ShowConfirmation(loc._("Are you sure you want to clear all?"), async result =>
            {
                if (result == MessageBoxResult.Yes)
                {
                    // Refreshing, loading and computation are all stopped before the matrix and
                    // loader are emptied and the empty view is shown. A replacement list is loaded
                    // only after that, so it never mixes with the old symbols.
                    this.sessionStoredSymbols.Clear();
                    this.StopUpdatingData();
                    this.correlationPlugin.Loader.Stop();
                    this.correlationPlugin.Matrix.StopCompute();
                    this.correlationPlugin.Matrix.Clear();
                    this.correlationPlugin.Loader.Clear();
                    this.ShowNoDataView();
                    if (replacement != null)
                        await this.AddSymbols(replacement.Symbols.ToArray());
                }
            });
        }

        /// <summary>
        /// Opens the priority plugin with fresh Column objects built from each symbol, so the
        /// matrix columns themselves are not handed out; the plugin reports the new order through
        /// the callback.
        /// </summary>
        private void PriorityButtonViewController_Click(object sender, EventArgs e)
        {
            Action<IEnumerable<IVisualPriority>> callback = delegate (IEnumerable<IVisualPriority> output)
            {
                // A null result leaves the order and the table untouched.
                if (output == null)
                {
                    return;
                }

                // The callback expects the returned items to be Column instances, because Cast
                // throws otherwise. The loader order follows the id list, and the matrix order
                // follows the same columns; the page table is emptied in between, then redrawn and
                // recomputed.
                var cols = output.Cast<Column>().ToList();

                this.StopUpdatingData();

                List<string> ordoredSymbolsId = new List<string>();
                cols.ForEach(c => ordoredSymbolsId.Add(c.Id));
                correlationPlugin.Loader.ChangeOrderOfLoadedSymbols(ordoredSymbolsId);

                this.Window.Browser.UpdateHtml(String.Empty, HtmlAction.DoInJavaScript, $"ClearTable();");

                this.correlationPlugin.Matrix.ResetColumnsOrder(cols);
                this.correlationPlugin.TableView.DrawTable();

                this.StartUpdatingData();
            };

            List<Column> emptyCopyColumns = new List<Column>();
            this.correlationPlugin.Matrix.Columns.ForEach(c => emptyCopyColumns.Add(new Column(c.Symbol)));

            PluginParameters parameters = new PluginParameters()
                .Add("CALLBACK", callback)
                .Add("PARAMETER", emptyCopyColumns)
                .Add("PARAMETER2", 1);

            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
            {
                Name = "PriorityPlugin",
                Marker = this.ID,
                Parameters = parameters
            });
        }

        /// <summary>
        /// Called for each loaded history. The symbol is added to session storage once, matched
        /// through CompareTo, so loading the same symbol twice leaves one entry. The history itself
        /// is always handed to the matrix.
        /// </summary>
        private void Loader_LoadCallBack(HistoricalData historicalData)
        {
            if (!this.sessionStoredSymbols.Exists(i => i.CompareTo(historicalData.Symbol) == 0))
            {
                this.sessionStoredSymbols.Add(historicalData.Symbol);
            }

            this.correlationPlugin.Matrix.AddHistoricalData(historicalData);
        }

        /// <summary>
        /// Raised as each symbol starts loading. The editing controls stay disabled until
        /// UpdateData enables them again after a computation, and the progress line reads e.g. 'ABC
        /// (2/5)' for the second of five symbols.
        /// </summary>
        private void Loader_StartLoad(string symbolName, int index, int totalCount)
        {
            this.addSymbolButtonViewController.Enabled = false;
            this.removeButtonViewController.Enabled = false;
            this.priorityButtonViewController.Enabled = false;
            this.algorithmController.Enabled = false;
            this.ShowLoadingView(symbolName, index, totalCount);
        }

        /// <summary>
        /// isStopping is held true only while UpdateData runs up to its first await, which keeps
        /// OnAsyncTimer from counting during that span. It is cleared afterwards, which also lifts
        /// any earlier pause set by StopUpdatingData.
        /// </summary>
        private void StartUpdatingData()
        {
            this.isStopping = true;
            this.UpdateData();
            this.isStopping = false;
        }

        /// <summary>
        /// Pauses the timed refresh in OnAsyncTimer. It does not stop a computation that is already
        /// running; callers do that separately through Matrix.StopCompute.
        /// </summary>
        private void StopUpdatingData()
        {
            this.isStopping = true;
        }

        /// <summary>
        /// A new timeframe changes which ranges are allowed, so the range list is rebuilt from
        /// PeriodManager and a range is chosen before any reload.
        /// </summary>
        private async void TfController_ValueChanged(ViewController viewController)
        {
            this.StopUpdatingData();
            this.correlationPlugin.Matrix.StopCompute();

            // With no selection the handler returns after the pause, so the timed refresh stays
            // off until something calls StartUpdatingData.
            if ((viewController as DropDownViewController).SelectedItem == null)
            {
                return;
            }

            var period = (Period)((viewController as DropDownViewController).SelectedItem.Value);

            this.correlationPlugin.SetTimeFrame(period);
            var timeFrame = this.periodManager.GetTfByValue(period);
            var ranges = this.periodManager.GetAllowedRanges(timeFrame);
            this.rangeController.Items = this.GetComboItems(ranges).ToList();
            // The first allowed range is the default. A saved range is kept only if it matches an
            // allowed range by both name and value, e.g. a saved range that the new timeframe does
            // not offer falls back to the first entry.
            var range = ranges.FirstOrDefault();

            if (this.correlationPlugin.CorrelationParams.Range != default(Period))
            {
                var savedRange = this.periodManager.GetRangeByValue(this.correlationPlugin.CorrelationParams.Range);
                if (ranges.Any(i => i.Name == savedRange.Name && i.Value == savedRange.Value))
                {
                    range = savedRange;
                }
            }

            // The range dropdown is localized again because its items were just replaced.
            this.rangeController.SelectedItem = new ComboItem(range.Name, range.Value);
            this.rangeController.Localize(base.PluginInfo.FolderName);

            // if symbols already downloaded.
            if (this.correlationPlugin.Loader.LoadedSymbols.Any())
            {
                // Loaded symbols are reloaded under the new timeframe. The view and the matrix are
                // cleared first, and computation restarts only after ReLoad finishes.
                this.ShowNoDataView();
                this.correlationPlugin.Matrix.Clear();
                await this.correlationPlugin.Loader.ReLoad();
                this.StartUpdatingData();
            }
        }

        /// <summary>
        /// Unlike timeframe and range, an algorithm change needs no reload: the existing histories
        /// are recomputed when any columns exist.
        /// </summary>
        private void AlgorithmController_ValueChanged(ViewController viewController)
        {
            this.StopUpdatingData();
            this.correlationPlugin.Matrix.StopCompute();

            // Like the other dropdowns, this handler returns when no item is selected.
            if ((viewController as DropDownViewController).SelectedItem == null)
            {
                return;
            }

            var algorithm = (AlgorithmType)((viewController as DropDownViewController).SelectedItem.Value);
            this.correlationPlugin.SetAlgorithm(algorithm);

            if (this.correlationPlugin.Matrix.Columns.Any())
            {
                this.StartUpdatingData();
            }
        }

        /// <summary>
        /// The range sets the depth of history, so symbols already loaded are reloaded after the
        /// matrix and view are cleared, and computation restarts once ReLoad completes.
        /// </summary>
        private async void RangeController_ValueChanged(ViewController viewController)
        {
            this.StopUpdatingData();
            this.correlationPlugin.Matrix.StopCompute();

            if ((viewController as DropDownViewController).SelectedItem == null)
            {
                return;
            }

            var period = (Period)((viewController as DropDownViewController).SelectedItem.Value);

            this.correlationPlugin.SetRange(period);

            // if symbols already downloaded.
            if (this.correlationPlugin.Loader.LoadedSymbols.Any())
            {
                this.correlationPlugin.Matrix.Clear();
                this.ShowNoDataView();
                await this.correlationPlugin.Loader.ReLoad();
                this.StartUpdatingData();
            }
        }

        /// <summary>
        /// Opens the symbol lookup in multi-select mode, placed just inside the panel's top-left
        /// corner (5 right and 55 down from the window bounds), and routes its selection into
        /// AddSymbols.
        /// </summary>
        private void AddSymbolButtonViewController_Click(object sender, EventArgs e)
        {
            this.Window.InvokeAsync<bool>(() =>
            {
                Rectangle bornds = this.Window.Bounds;

                Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
                {
                    Name = "SymbolsLookupPlugin",
                    Parameters = new PluginParameters()
                        .Add("CALLBACK", new Action<IList<Symbol>>(async symbols =>
                        {
                            await this.AddSymbols(symbols);
                        }))
                        .Add("WINDOW_POSITION_TYPE", NativeWindowDefaultPositionType.Custom)
                        .Add("POSITION", new Point(bornds.Left + 5, bornds.Top + 55))
                        .Add("SearchRequest", string.Empty)
                        .Add("SelectionMode", SelectionMode.Multi)
                });

                return true;
            });
        }

        /// <summary>
        /// Receives symbols from the lookup, saved lists, drag and drop or a replacement list; a
        /// null collection does nothing.
        /// </summary>
        private async Task AddSymbols(IEnumerable<Symbol> symbols)
        {
            if (symbols == null)
            {
                return;
            }

            // Each symbol is resolved again through Core by its id and connection, and entries
            // that are null or cannot be resolved are skipped; e.g. from a list of three where one
            // id no longer resolves, two reach the loader. Loading runs only when the loader
            // reports symbols waiting, and refreshing is paused for the load and restarted after
            // it.
            await Task.Factory.StartNew(async () =>
            {
                List<Symbol> loadedSymbols = new List<Symbol>();
                foreach (var symbol in symbols)
                {
                    if (symbol != null)
                    {
                        var loadedSymbol = Core.Instance.GetSymbol(new GetSymbolRequestParameters() { SymbolId = symbol.Id }, symbol.ConnectionId);
                        if (loadedSymbol != null)
                        {
                            loadedSymbols.Add(loadedSymbol);
                        }
                    }
                }

                this.correlationPlugin.Loader.AddSymbols(loadedSymbols);
                if (this.correlationPlugin.Loader.NonLoadedSymbols.Any())
                {
                    this.StopUpdatingData();
                    await this.correlationPlugin.Loader.Load();
                    this.StartUpdatingData();
                }
            });
        }

        /// <summary>
        /// The saved-lists menu receives a copy of the session symbols, so later changes to this
        /// panel's list do not alter the list the menu was given.
        /// </summary>
        private void SymbolsListsViewController_Click(object sender, EventArgs e)
        {
            this.symbolListContextMenuManager.ShowContextMenu(this.sessionStoredSymbols.ToList());
        }

        /// <summary>
        /// Replace goes through ClearAll, so the user confirms and the old symbols are removed
        /// before the list is added; append only adds to what is already there.
        /// </summary>
        private void SymbolListContextMenuManager_OnReplaceToWatchlistClick(SymbolList symbolList)
        {
            this.ClearAll(symbolList);
        }

        private async void SymbolListContextMenuManager_OnAppendToWatchlistClick(SymbolList symbolList)
        {
            await this.AddSymbols(symbolList.Symbols.ToArray());
        }

        /// <inheritdoc />
        public override async void Populate(PluginParameters args = null)
        {
            // Rebuilds the panel from stored state. Everything is stopped and emptied, the session
            // symbols are queued in the loader again, and the timeframe and algorithm dropdowns
            // are filled and selected from the saved parameters.
            base.Populate(args);

            this.StopUpdatingData();
            this.ShowNoDataView();
            this.correlationPlugin.Loader.Stop();
            this.correlationPlugin.Matrix.StopCompute();
            this.correlationPlugin.Loader.Clear();
            this.correlationPlugin.Matrix.Clear();
            this.correlationPlugin.Loader.AddSymbols(this.sessionStoredSymbols);

            // The first available timeframe is the default unless a saved timeframe differs from
            // default(Period).
            var timeFrame = this.periodManager.AvailableTFs.FirstOrDefault();
            if (this.correlationPlugin.CorrelationParams.TimeFrame != default(Period))
            {
                timeFrame = this.periodManager.GetTfByValue(this.correlationPlugin.CorrelationParams.TimeFrame);
            }

            // The range list is not filled here; TfController_ValueChanged is where this class
            // builds it from the chosen timeframe.
            tfController.Items = this.GetComboItems(this.periodManager.AvailableTFs).ToList();
            tfController.SelectedItem = new ComboItem(timeFrame.Name, timeFrame.Value);

            algorithmController.Items = this.GetComboItems(this.periodManager.AvailableAlgorithms).ToList();
            algorithmController.SelectedItem = new ComboItem(this.correlationPlugin.CorrelationParams.Algorithm.ToString(), this.correlationPlugin.CorrelationParams.Algorithm);

            // Symbols load only when the loader reports some waiting, e.g. with no saved symbols
            // the panel stays on the empty view.
            if (this.correlationPlugin.Loader.NonLoadedSymbols.Any())
            {
                await this.correlationPlugin.Loader.Load();
                this.StartUpdatingData();
            }
        }

        /// <summary>
        /// Gets all panel settings.
        /// </summary>
        public override IList<SettingItem> Settings
        {
            // Hidden items persist the symbols and the timeframe, range and algorithm. Visible
            // items cover the value position, toolbar, close confirmation, fonts and colours. The
            // symbols are taken from the matrix columns, so only symbols that reached the matrix
            // are saved.
            get
            {
                var settings = base.Settings;
                var selectedSymbols = new List<SettingItem>();

                foreach (var column in this.correlationPlugin.Matrix.Columns)
                {
                    selectedSymbols.Add(new SettingItemSymbol(column.Symbol.Name, column.Symbol));
                }
                settings.Add(new SettingItemGroup("SelectedSymbols", selectedSymbols)
                {
                    VisibilityMode = VisibilityMode.Hidden
                });
                settings.Add(new SettingItemPeriod("Range", this.correlationPlugin.CorrelationParams.Range)
                {
                    VisibilityMode = VisibilityMode.Hidden
                });
                settings.Add(new SettingItemPeriod("TimeFrame", this.correlationPlugin.CorrelationParams.TimeFrame)
                {
                    VisibilityMode = VisibilityMode.Hidden
                });
                settings.Add(new SettingItemString("Algorithm", this.correlationPlugin.CorrelationParams.Algorithm.ToString())
                {
                    VisibilityMode = VisibilityMode.Hidden
                });
                settings.Add(new SettingItemSelector("matrixValuesPosition", this.correlationPlugin.TableView.MatrixValuesPosition, TableView.MATRIX_VALUES_POSITION_OPTIONS)
                {
                    Text = loc._("Matrix values position"),
                });
                settings.Add(new SettingItemBoolean("ShowToolbar", this.IsToolbarShown)
                {
                    Text = loc._("Show toolbar")
                });
                settings.Add(new SettingItemPairColor("activeHeaderColor", new PairColor(this.cellStyleHelper.ActiveCellColor.TextColor, this.cellStyleHelper.ActiveCellColor.BackColor, loc._("Text"), loc._("Back")))
                {
                    Text = loc._("Active header color"),
                });
                settings.Add(new SettingItemPairColor("deleteHeaderColor", new PairColor(this.cellStyleHelper.DeleteCellColor.TextColor, this.cellStyleHelper.DeleteCellColor.BackColor, loc._("Text"), loc._("Back")))
                {
                    Text = loc._("Delete header color"),
                });
                // The item is keyed by the static property's name, and the setter applies it only
                // during deserialization.
                settings.Add(new SettingItemBoolean(nameof(ShowConfirmationOnClosePanel), this.UseCloseConfirmation)
                {
                    Text = loc._("Confirm on panel's close"),
                    SortIndex = 100,
                });

                // Header and cell items are grouped under separators with sort indexes 10 and 50.
                var headerStyle = new SettingItemSeparatorGroup("Header style", 10);
                settings.Add(new SettingItemFont("headerFont", this.cellStyleHelper.HeaderFont)
                {
                    Text = loc._("Header font"),
                    SeparatorGroup = headerStyle
                });
                settings.Add(new SettingItemPairColor("headerColor", new PairColor(this.cellStyleHelper.HeaderCellColor.TextColor, this.cellStyleHelper.HeaderCellColor.BackColor, loc._("Text"), loc._("Back")))
                {
                    Text = loc._("Header color"),
                    SeparatorGroup = headerStyle
                });

                var cellStyle = new SettingItemSeparatorGroup("Cell style", 50);
                settings.Add(new SettingItemFont("cellFont", this.cellStyleHelper.HeatmapFont)
                {
                    Text = loc._("Cell font"),
                    SeparatorGroup = cellStyle
                });
                settings.Add(new SettingItemPairColor("cellColor1", new PairColor(this.cellStyleHelper.Level1_CellColor.TextColor, this.cellStyleHelper.Level1_CellColor.BackColor, loc._("Text"), loc._("Back")))
                {
                    Text = loc._("Level 1 cell color"),
                    SeparatorGroup = cellStyle
                });
                settings.Add(new SettingItemPairColor("cellColor2", new PairColor(this.cellStyleHelper.Level2_CellColor.TextColor, this.cellStyleHelper.Level2_CellColor.BackColor, loc._("Text"), loc._("Back")))
                {
                    Text = loc._("Level 2 cell color"),
                    SeparatorGroup = cellStyle
                });
                settings.Add(new SettingItemPairColor("cellColor3", new PairColor(this.cellStyleHelper.Level3_CellColor.TextColor, this.cellStyleHelper.Level3_CellColor.BackColor, loc._("Text"), loc._("Back")))
                {
                    Text = loc._("Level 3 cell color"),
                    SeparatorGroup = cellStyle
                });
                settings.Add(new SettingItemPairColor("cellColor4", new PairColor(this.cellStyleHelper.Level4_CellColor.TextColor, this.cellStyleHelper.Level4_CellColor.BackColor, loc._("Text"), loc._("Back")))
                {
                    Text = loc._("Level 4 cell color"),
                    SeparatorGroup = cellStyle
                });
                settings.Add(new SettingItemPairColor("cellColor5", new PairColor(this.cellStyleHelper.Level5_CellColor.TextColor, this.cellStyleHelper.Level5_CellColor.BackColor, loc._("Text"), loc._("Back")))
                {
                    Text = loc._("Level 5 cell color"),
                    SeparatorGroup = cellStyle
                });
                return settings;
            }

            // Applies saved items by name, and a missing item leaves its current value in place.
            // Symbols only replace sessionStoredSymbols here; Populate is what loads them.
            set
            {
                base.Settings = value;

                var selectedSymbols = value.FirstOrDefault(i => i.Name == "SelectedSymbols");
                if (selectedSymbols != null)
                {
                    // Only Symbol values from the group's items are kept.
                    this.sessionStoredSymbols = (selectedSymbols.Value as IList<SettingItem>)?.Select(i => i.Value).OfType<Symbol>().ToList();
                }

                var timeFrame = value.FirstOrDefault(i => i.Name == "TimeFrame");
                var range = value.FirstOrDefault(i => i.Name == "Range");
                var algorithm = value.FirstOrDefault(i => i.Name == "Algorithm");

                // The algorithm is stored as its enum name, the string the getter writes with
                // ToString, and is parsed back to AlgorithmType here.
                if (algorithm != null)
                {
                    this.correlationPlugin.SetAlgorithm((AlgorithmType)Enum.Parse(typeof(AlgorithmType), algorithm.Value.ToString()));
                }
                if (timeFrame != null)
                {
                    this.correlationPlugin.SetTimeFrame((Period)timeFrame.Value);
                }
                if (range != null)
                {
                    this.correlationPlugin.SetRange((Period)range.Value);
                }

                var settingsHolder = new SettingsHolder(value);
                if (settingsHolder.TryGetValue("matrixValuesPosition", out var item))
                {
                    this.correlationPlugin.TableView.MatrixValuesPosition = item.Value as string;
                }

                if (settingsHolder.TryGetValue(nameof(ShowConfirmationOnClosePanel), out item))
                {
                    // The close confirmation is taken only when the item is being deserialized,
                    // not on other kinds of value change.
                    if (item.ValueChangingReason == SettingItemValueChangingReason.Deserialization)
                    {
                        this.UseCloseConfirmation = (bool)item.Value;
                    }
                }

                if (settingsHolder.TryGetValue("ShowToolbar", out item))
                {
                    this.IsToolbarShown = (bool)item.Value;
                }

                if (settingsHolder.TryGetValue("headerFont", out item))
                {
                    this.cellStyleHelper.HeaderFont = item.Value as Font;
                }

                // Colour pairs are applied only when the item holds a PairColor. Color1 becomes
                // the text colour and Color2 the back colour, the same order the getter builds
                // them in.
                if (settingsHolder.TryGetValue("headerColor", out item))
                {
                    if (item.Value is PairColor colors)
                    {
                        this.cellStyleHelper.HeaderCellColor = new CellColor(colors.Color1, colors.Color2);
                    }
                }

                if (settingsHolder.TryGetValue("activeHeaderColor", out item))
                {
                    if (item.Value is PairColor colors)
                    {
                        this.cellStyleHelper.ActiveCellColor = new CellColor(colors.Color1, colors.Color2);
                    }
                }

                if (settingsHolder.TryGetValue("deleteHeaderColor", out item))
                {
                    if (item.Value is PairColor colors)
                    {
                        this.cellStyleHelper.DeleteCellColor = new CellColor(colors.Color1, colors.Color2);
                    }
                }

                if (settingsHolder.TryGetValue("cellFont", out item))
                {
                    this.cellStyleHelper.HeatmapFont = item.Value as Font;
                }

                if (settingsHolder.TryGetValue("cellColor1", out item))
                {
                    if (item.Value is PairColor colors)
                    {
                        this.cellStyleHelper.Level1_CellColor = new CellColor(colors.Color1, colors.Color2);
                    }
                }

                if (settingsHolder.TryGetValue("cellColor2", out item))
                {
                    if (item.Value is PairColor colors)
                    {
                        this.cellStyleHelper.Level2_CellColor = new CellColor(colors.Color1, colors.Color2);
                    }
                }

                if (settingsHolder.TryGetValue("cellColor3", out item))
                {
                    if (item.Value is PairColor colors)
                    {
                        this.cellStyleHelper.Level3_CellColor = new CellColor(colors.Color1, colors.Color2);
                    }
                }

                if (settingsHolder.TryGetValue("cellColor4", out item))
                {
                    if (item.Value is PairColor colors)
                    {
                        this.cellStyleHelper.Level4_CellColor = new CellColor(colors.Color1, colors.Color2);
                    }
                }

                if (settingsHolder.TryGetValue("cellColor5", out item))
                {
                    if (item.Value is PairColor colors)
                    {
                        this.cellStyleHelper.Level5_CellColor = new CellColor(colors.Color1, colors.Color2);
                    }
                }
            }
        }

        /// <inheritdoc />
        public override IList<SettingItem> SettingsToLayout
        {
            // Layout settings drop the SelectedSymbols group, so a saved layout restores
            // parameters and styles but not the symbol list.
            get
            {
                var settingsHolder = new SettingsHolder(this.Settings);
                settingsHolder.Remove("SelectedSymbols");
                return settingsHolder.Values.ToList();
            }
        }

        /// <inheritdoc />
        public override void OnAsyncTimer()
        {
            // Nothing runs before Initialize has created the plugin. While refreshing is not
            // paused, each tick adds one to the counter; on the twentieth tick the matrix is
            // recomputed and the count restarts, so ticks 1 to 19 do nothing.
            base.OnAsyncTimer();
            if (this.correlationPlugin == null)
            {
                return;
            }

            if (!this.isStopping)
            {
                this.counter++;
                if (this.counter == 20)
                {
                    this.StartUpdatingData();
                    this.counter = 0;
                }
            }

            // The saved-lists button is enabled when this panel has session symbols or the
            // platform holds at least one symbol list.
            if (this.symbolsListsViewController != null)
            {
                this.symbolsListsViewController.Enabled =
                    this.sessionStoredSymbols.Count > 0 || Core.Instance.SymbolListManager.Count != 0;
            }
        }

        /// <inheritdoc />
        protected override ExporterData GetExportData()
        {
            // Refreshing is paused while the matrix data is read for export and restarted
            // afterwards, which also runs a recompute.
            this.StopUpdatingData();
            var exportData = this.correlationPlugin.TableView.GetExportMatrixData();
            exportData.PanelName = this.Name;
            this.StartUpdatingData();
            return exportData;
        }

        /// <inheritdoc />
        public override async void OnDragDrop(NativeDragEventArgs ev)
        {
            // Drops with no data, an empty array or this panel as their source are ignored. From
            // the rest, only items exposing a non-null current symbol are added.
            if (ev.Data == null)
            {
                return;
            }

            if (ev.Data.Length == 0 || ev.Source == this)
            {
                return;
            }

            List<Symbol> symbols = new List<Symbol>();
            for (int i = 0; i < ev.Data.Length; i++)
            {
                if (ev.Data[i] is ICurrentSymbol source && source.CurrentSymbol != null)
                {
                    symbols.Add(source.CurrentSymbol);
                }
            }

            await this.AddSymbols(symbols);
        }

        /// <inheritdoc />
        protected override List<Type> DragDropSupportedTypes
        {
            get
            {
                // ICurrentSymbol is added to the base types so such items are accepted, matching
                // what OnDragDrop reads.
                var types = base.DragDropSupportedTypes;
                types.Add(typeof(ICurrentSymbol));
                return types;
            }
        }

        private bool IsToolbarShown
        {
            get => this.isToolbarShown;
            set
            {
                // Setting the same value does nothing; a change toggles the withToolbar class on
                // the panel element.
                if (this.isToolbarShown == value)
                {
                    return;
                }

                this.isToolbarShown = value;
                this.Window.Browser.UpdateHtml("panel", this.isToolbarShown ? HtmlAction.AddClass : HtmlAction.RemoveClass, "withToolbar");
            }
        }

        /// <summary>
        /// Computes only when the matrix and the loader both report Ready and at least one column
        /// exists; otherwise the call does nothing. The controls disabled in Loader_StartLoad are
        /// enabled again once the computation task ends.
        /// </summary>
        private async void UpdateData()
        {
            if (this.correlationPlugin.Matrix.Status == MatrixStatus.Ready &&
                this.correlationPlugin.Loader.Status == LoaderStatus.Ready &&
                this.correlationPlugin.Matrix.Columns.Any())
            {
                // calculate matrix
                var task = this.correlationPlugin.Matrix.StartCompute();
                await task;

                this.addSymbolButtonViewController.Enabled = true;
                this.removeButtonViewController.Enabled = true;
                this.priorityButtonViewController.Enabled = true;
                this.algorithmController.Enabled = true;

                // The cells from TableView.GetData are sent to the page as the new matrix
                // contents.
                if (task.IsCompleted)
                {
                    // create dto for js
                    var responce = this.correlationPlugin.TableView.GetData();
                    this.UpdateTable(responce);
                }
            }
        }

        /// <summary>
        /// Both overlay blocks get the none class, so neither the empty message nor the loading
        /// message covers the new table.
        /// </summary>
        private void UpdateTable(IEnumerable<CellView> responce)
        {
            var jsonString = JsonConvert.SerializeObject(responce);

            this.Window.Browser.UpdateHtml("noFoundBlock:noData", HtmlAction.AddClass, "none");
            this.Window.Browser.UpdateHtml("noFoundBlock:Loading", HtmlAction.AddClass, "none");
            this.Window.Browser.UpdateHtml(string.Empty, HtmlAction.DoInJavaScript, "UpdateData(" + jsonString + ");");
        }

        /// <summary>
        /// The header style object is serialized and passed to the page's UpdateHeaderStyle
        /// function.
        /// </summary>
        private void UpdateTableHeaderStyle(CellStyle cellStyle)
        {
            var jsonString = JsonConvert.SerializeObject(cellStyle);

            this.Window.Browser.UpdateHtml(string.Empty, HtmlAction.DoInJavaScript, "UpdateHeaderStyle(" + jsonString + ");");
        }

        /// <inheritdoc />
        public override void Dispose()
        {
            // The symbol list menu handlers are detached first; then refreshing, loading and
            // computation are stopped, and the loader and matrix are emptied.
            base.Dispose();
            if (this.symbolListContextMenuManager != null)
            {
                this.symbolListContextMenuManager.OnReplaceToWatchlistClick -= this.SymbolListContextMenuManager_OnReplaceToWatchlistClick;
                this.symbolListContextMenuManager.OnAppendToWatchlistClick -= this.SymbolListContextMenuManager_OnAppendToWatchlistClick;
            }

            this.StopUpdatingData();
            this.correlationPlugin.Loader.Stop();
            this.correlationPlugin.Matrix.StopCompute();
            this.correlationPlugin.Loader.Clear();
            this.correlationPlugin.Matrix.Clear();
        }

        /// <summary>
        /// Turns timeframes, ranges and algorithms into ComboItems by name and value. Objects of
        /// any other type are skipped, so a collection holding only strings yields an empty list.
        /// </summary>
        private IEnumerable<ComboItem> GetComboItems(IEnumerable<object> collection)
        {
            List<ComboItem> comboItems = new List<ComboItem>();
            foreach (var c in collection)
            {
                if (c is TimeFrame transfer)
                {
                    comboItems.Add(new ComboItem(transfer.Name, transfer.Value));
                }
                else if (c is Range range)
                {
                    comboItems.Add(new ComboItem(range.Name, range.Value));
                }
                else if (c is Algorithm algorithm)
                {
                    comboItems.Add(new ComboItem(algorithm.Name, algorithm.Value));
                }
            }

            return comboItems;
        }

        /// <summary>
        /// Hides the empty message, shows the loading block and writes the current symbol with its
        /// position, e.g. 'ABC (3/4)'.
        /// </summary>
        private void ShowLoadingView(string symbolName, int currentIndex, int totalCount)
        {
            this.Window.Browser.UpdateHtml("noFoundBlock:noData", HtmlAction.AddClass, "none");
            this.Window.Browser.UpdateHtml("noFoundBlock:Loading", HtmlAction.RemoveClass, "none");
            this.Window.Browser.UpdateHtml("loading_symbol:info", HtmlAction.InnerHTML, $"{symbolName} ({currentIndex}/{totalCount})");
        }

        /// <summary>
        /// Resets the controls for an empty matrix: clearing and reordering are disabled because
        /// there is nothing to act on, while adding symbols and choosing the algorithm stay
        /// available. The table is emptied and the no-data block is shown in place of the loading
        /// block.
        /// </summary>
        private void ShowNoDataView()
        {
            this.removeButtonViewController.Enabled = false;
            this.priorityButtonViewController.Enabled = false;
            this.addSymbolButtonViewController.Enabled = true;
            this.algorithmController.Enabled = true;

            this.Window.Browser.UpdateHtml(String.Empty, HtmlAction.DoInJavaScript, "ClearTable();");
            this.Window.Browser.UpdateHtml("noFoundBlock:noData", HtmlAction.RemoveClass, "none");
            this.Window.Browser.UpdateHtml("noFoundBlock:Loading", HtmlAction.AddClass, "none");
        }

        /// <inheritdoc />
        public override void Localize()
        {
            // Dropdowns are localized with this plugin's folder name, buttons and tooltips get
            // translated text, and the empty and loading blocks get their messages.
            base.Localize();
            this.rangeController.Localize(base.PluginInfo.FolderName);
            this.algorithmController.Localize(base.PluginInfo.FolderName);
            this.tfController.Localize(base.PluginInfo.FolderName);

            this.stopLoadingButtonViewController.Text = loc._("Stop loading");
            this.removeButtonViewController.Text = loc._("Clear");
            this.priorityButtonViewController.Text = loc._("Priority manager");

            this.addSymbolButtonViewController.Tooltip = loc._("Add new symbol");
            this.symbolsListsViewController.Tooltip = loc._("Saved lists");
            this.stopLoadingButtonViewController.Tooltip = loc._("Stop loading");
            this.removeButtonViewController.Tooltip = loc._("Remove all symbols");
            this.rangeController.Tooltip = loc._("Depth of history");
            this.algorithmController.Tooltip = loc._("Select algorithm");
            this.tfController.Tooltip = loc._("Select aggregation");

            this.Window.Browser.UpdateHtml("noFound_main_text", HtmlAction.InnerHTML, loc._("No data to render"));
            this.Window.Browser.UpdateHtml("noFound_additional_text", HtmlAction.InnerHTML, loc._("Stat matrix will be displayed once we have the required data"));
            this.Window.Browser.UpdateHtml("loading_text", HtmlAction.InnerHTML, loc._("Loading"));
            this.Window.Browser.UpdateHtml("loading_additional_text", HtmlAction.InnerHTML, loc._("Stat matrix will be displayed once we have the required data"));

            SetLocalizedDiagonalTitle();

            base.UpdateTitle();
        }

        private void SetLocalizedDiagonalTitle()
        {
            // Diagonal cells act as delete buttons, so the page gives them the localized Remove
            // symbol title, placed inside single quotes in the script call.
            this.Window.Browser.UpdateHtml(String.Empty, HtmlAction.DoInJavaScript, $"SetTitleForDiagonalCells('{loc._("Remove symbol")}')");
        }

        /// <inheritdoc />
        public override ConnectionDependency GetConnectionStateDependency()
        {
            // Collects the connection ids of every session symbol, skipping symbols with no
            // dependency, and removes duplicates, so three symbols on one connection yield one id.
            // The panel is hidden while those connections are offline.
            var dependentIds = new List<string>();
            foreach (var symbol in this.sessionStoredSymbols)
            {
                dependentIds.AddRange(symbol.GetConnectionStateDependency()?.DependentConnectionsIds ?? Array.Empty<string>());
            }

            return new ConnectionDependency()
            {
                Behavior = ConnectionDependencyBehavior.HideWhenOffline,
                DependentConnectionsIds = dependentIds.Distinct().ToArray()
            };
        }
    }
}
