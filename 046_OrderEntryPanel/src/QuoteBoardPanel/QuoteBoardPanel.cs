/*
 * Hosts a quote board inside a browser-rendered panel. Initialize builds a QBoardPlugin from a
 * history loader, a board manager and a viewer, wires the page's context-menu events and toolbar
 * controls, and subscribes to the manager's and viewer's board events. Manager events keep
 * sessionRequests, a list of Request records that mirrors the boards; the Settings getter saves
 * this list, the setter rebuilds it, and Populate recreates boards from it unless symbols are
 * passed in. Viewer events push serialized board views into the page through script calls.
 * OnAsyncTimer pushes the ticker, whose elapsed handler asks the manager to recalculate.
 */
#region imports

using System.Drawing;
using System;
using System.Collections.Generic;
using System.Dynamic;
using System.Linq;
using System.Threading.Tasks;
using QuoteBoardPanel.Models;
using QuoteBoardPanel.Views;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using Range = QuoteBoardPanel.Models.Range;
using Newtonsoft.Json;

#endregion imports

namespace QuoteBoardPanel
{
    public sealed class QuoteBoardPanel : Plugin
    {
        #region Properties

        /// <summary>
        /// Name of the plugin that CallQBoardCellSettingView opens to create or edit a single
        /// board.
        /// </summary>
        private const string QBOARD_SETTING_SCREEN_NAME = "QBoardCellSettingScreen";
        /// <summary>
        /// Period given to the TimeTicker, which is pushed from OnAsyncTimer and, on elapse,
        /// triggers QManager.RecalculateData.
        /// </summary>
        private const int ON_ASYNC_TIMER_PERIOD = 1;

        /// <summary>
        /// Static, so every instance of this panel shares one value: changing UseCloseConfirmation
        /// in one panel changes it for all of them.
        /// </summary>
        private static bool ShowConfirmationOnClosePanel { get; set; }

        public sealed override bool UseCloseConfirmation
        {
            get => ShowConfirmationOnClosePanel;
            set => ShowConfirmationOnClosePanel = value;
        }

        public static PluginInfo GetInfo() => new PluginInfo()
            {
                Name = "QuoteBoardPanel",
                Title = loc.key("Quote board"),
                Group = PluginGroup.Utility,
                ShortName = "QB",
                SortIndex = 35,
                AllowSettings = true,
                WindowParameters = new NativeWindowParameters(NativeWindowParameters.Panel)
                {
                    AllowFullScreenButton = false,
                },
                CustomProperties = new Dictionary<string, object> { { "ALLOW_MANUAL_CREATION", true } },
            };

        private TerminalHelper th;
        private QBoardPlugin plugin;

        private TimeTicker ticker;

        private ButtonViewController addQBoardButtonVC;
        private ButtonViewController removeButtonViewController;
        private ButtonViewController addQBoardButtonOnNotFoundVC;
        private DropDownViewController periodController;

        /// <summary>
        /// Range chosen in the toolbar drop-down. Changing it reassigns every existing board's
        /// range, and it is saved as the hidden defaultPeriod setting.
        /// </summary>
        private Range defaultPeriod;

        /// <summary>
        /// Requests that mirror the current boards, kept in step by the QManager handlers, written
        /// out by the Settings getter and replayed by Populate. Entries added through
        /// QManager_OnBoardAdded never duplicate an existing symbol, range and connection.
        /// </summary>
        private List<Request> sessionRequests;

        public sealed override void Initialize()
        {
            base.Initialize();

            this.defaultPeriod = Range.Day1;
            this.sessionRequests = new List<Request>();

            // The ticker is created before the plugin, because later handlers such as
            // ContextMenuService_OnRemoveClick and the settings callback start and stop it.
            this.ticker = new TimeTicker(ON_ASYNC_TIMER_PERIOD);
            this.ticker.OnTimeElapsed += Ticker_OnTimeElapsed;

            this.th = new TerminalHelper(new TerminalSettings());
            this.plugin = new QBoardPlugin(
                new QHistoryLoader(),
                new QBoardManager(this.th.TerminalSettings),
                new QBoardViewer(this.th, new Font("Tahoma", 12), new Font("Tahoma", 10)));

            // plugin.Initialize runs before QManager is handed to the custom title and before any
            // manager or viewer events are subscribed.
            plugin.Initialize();
            CustomPluginTitle = new QuoteBoardPluginTitle(plugin.QManager);

            Window.Browser.AddEventHandler("main", "oncontextmenu", OnMainContextMenuClick, true);
            Window.Browser.AddEventHandler("main", "onItemContextMenu", OnItemContextMenu, true);
            // Runs the page's Subscribe script so the page raises onItemContextMenu, which the
            // handler registered above receives with the clicked board's panelId.
            Window.Browser.UpdateHtml(string.Empty, HtmlAction.RunOnStart, $"Subscribe('main', 'onItemContextMenu')");

            this.addQBoardButtonVC = new ButtonViewController(Window.Browser, $"qboardsetting_screen");
            this.addQBoardButtonVC.Initialize();
            this.addQBoardButtonVC.Click += AddQBoardButtonViewController_Click;

            // Second add button with its own element id; it shares the toolbar button's click
            // handler, so both open the same symbol lookup.
            this.addQBoardButtonOnNotFoundVC = new ButtonViewController(Window.Browser, $"qboardsetting_screen_onNF");
            this.addQBoardButtonOnNotFoundVC.Initialize();
            this.addQBoardButtonOnNotFoundVC.Click += AddQBoardButtonViewController_Click;

            this.removeButtonViewController = new ButtonViewController(Window.Browser, $"symbol_clear");
            this.removeButtonViewController.Initialize();
            this.removeButtonViewController.Click += RemoveButtonViewController_Click;

            this.periodController = new DropDownViewController(Window.Browser, "range");
            this.periodController.Initialize();
            this.periodController.ValueChanged += PeriodController_ValueChanged;

            // The drop-down lists only the ranges that Range.GetAllowedRanges returns, each
            // carrying the Range object itself as the item value that
            // PeriodController_ValueChanged casts back.
            this.periodController.Items = Range.GetAllowedRanges()
                .Select(r => new ComboItem(r.Name, r))
                .ToList();
            this.periodController.SelectedItem = new ComboItem(defaultPeriod.Name, defaultPeriod);

            // Viewer events update the page; the manager events below update sessionRequests.
            // Dispose removes both sets in the same order.
            plugin.QViewer.OnBoardAdded += QViewer_OnBoardAdded;
            plugin.QViewer.OnBoardRemoved += QViewer_OnBoardRemoved;
            plugin.QViewer.OnBoardUpdated += QViewer_OnBoardUpdated;

            this.plugin.QManager.OnBoardAdded += QManager_OnBoardAdded;
            this.plugin.QManager.OnBoardRemoved += QManager_OnBoardRemoved;
            this.plugin.QManager.OnBoardUpdated += QManager_OnBoardUpdated;
        }

        /// <summary>
        /// Replaces the entry whose ID matches the updated board with a fresh Request built from
        /// it. A board that has no entry, for example one skipped as a duplicate when added, is
        /// ignored.
        /// </summary>
        private void QManager_OnBoardUpdated(QBoard obj)
        {
            var rq = Request.FromModel(obj);
            var request = this.sessionRequests.Find(r => r.ID == rq.ID);
            if (request == null) return;

            var index = this.sessionRequests.IndexOf(request);
            this.sessionRequests[index] = rq;
        }

        /// <summary>
        /// While true, removal events leave sessionRequests untouched, so Populate can clear every
        /// board and still rebuild them from the saved list.
        /// </summary>
        private bool isRePopulate = false;
        private void QManager_OnBoardRemoved(QBoard obj)
        {
            if (this.isRePopulate) return;

            // Outside Populate, removing a board deletes its entry, so Clear All and Remove also
            // shrink the saved list.
            this.sessionRequests.RemoveAll(r => r.ID == obj.Id);
        }

        private void QManager_OnBoardAdded(QBoard obj)
        {
            var rq = Request.FromModel(obj);
            // Skips the add when an entry already has the same symbol, range and connection, even
            // if its ID differs. A board for the same symbol and range on another connection is
            // still recorded.
            if (this.sessionRequests
                .Any(r => r.Symbol.CompareTo(rq.Symbol) == 0
                        && r.Range.CompareTo(rq.Range) == 0
                        && r.Symbol.ConnectionId == rq.Symbol.ConnectionId)) return;

            this.sessionRequests.Add(rq);
        }

        /// <summary>
        /// Menu for the empty area of the board. Clear All and Settings are disabled while the
        /// manager holds no boards, and the Add item reuses the toolbar handler with null
        /// arguments.
        /// </summary>
        private void OnMainContextMenuClick(string elementId, object args) {
            var contextMenu = new NativeContextMenu()
            {
                Items = new List<NativeMenuItem>()
                {
                    new NativeMenuItem()
                    {
                        Text = loc._("Add quote panel"),
                        Action = item => AddQBoardButtonViewController_Click(null, null),
                    },
                    new NativeMenuItem()
                    {
                        Text = loc._("Show/hide toolbar"),
                        Action = item => this.IsToolbarShown = !this.IsToolbarShown,
                    },
                    new NativeMenuItem()
                    {
                        Text = loc._("Clear All"),
                        Enabled = !plugin.QManager.IsEmpty(),
                        Action = item =>  RemoveButtonViewController_Click(null, null),
                    },new NativeMenuItem()
                    {
                        Text = loc._("Settings"),
                        Enabled = !plugin.QManager.IsEmpty(),
                        Action = item => ShowPanelSettings("View"),
                    },
                }
            };

            // The menu is not shown directly; it and its Position are sent to ContextMenuPlugin as
            // parameters.
            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
            {
                Name = "ContextMenuPlugin",
                Parameters = new PluginParameters { { "PARAMETER", contextMenu }, { "POSITION", contextMenu.Position } }
            });
        }

        private void QViewer_OnBoardRemoved(Guid id)
        {
            Window.Browser.UpdateHtml(string.Empty, HtmlAction.RunOnStart, $"RemoveBoard('{id}')");
        }

        /// <summary>
        /// Ignores ids the manager no longer knows. The ticker is stopped during removal so no
        /// recalculation is triggered in between, and it is restarted even when the last board is
        /// gone and the no-data view is shown.
        /// </summary>
        private void ContextMenuService_OnRemoveClick(Guid id)
        {
            if (plugin.QManager.GetPanel(id) == null) return;
            ticker.Stop();
            plugin.QManager.RemoveBoard(id);

            if (plugin.QManager.IsEmpty()) ShowNoDataView();
            ticker.Start();
        }

        /// <summary>
        /// Opens the settings screen prefilled with a Request built from the board; the screen's
        /// callback sends the edited request through ProcessRequest.
        /// </summary>
        private void ContextMenuService_OnUpdateClick(Guid id)
        {
            var board = this.plugin.QManager.GetPanel(id);
            if (board == null) return;

            var rq = Request.FromModel(board);
            CallQBoardCellSettingView(rq);
        }

        /// <summary>
        /// Expects args as an ExpandoObject carrying panelId as a string. Non-expando args and ids
        /// that are not valid Guids are ignored, so no menu is shown.
        /// </summary>
        private void OnItemContextMenu(string elementId, object args)
        {
            var dObj = args as ExpandoObject;
            if (dObj == null) return;

            dynamic jObj = dObj;
            if (!Guid.TryParse((string)jObj.panelId, out var id)) return;

            var contextMenu = new NativeContextMenu()
            {
                Items = new List<NativeMenuItem>()
                {
                    new NativeMenuItem()
                    {
                        Text = loc._("Edit"),
                        Action = item => ContextMenuService_OnUpdateClick(id),
                    },
                    new NativeMenuItem()
                    {
                        Text = loc._("Remove"),
                        Action = item => ContextMenuService_OnRemoveClick(id),
                    },
                }
            };

            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
            {
                Name = "ContextMenuPlugin",
                Parameters = new PluginParameters { { "PARAMETER", contextMenu }, { "POSITION", contextMenu.Position } }
            });
        }

        /// <summary>
        /// Values updates only refresh numbers in the page, while Full updates replace the whole
        /// board and also pass a flag telling whether the board holds any real value.
        /// </summary>
        private void QViewer_OnBoardUpdated(QBoardView obj, QUpdateViewType viewType)
        {
            if (viewType == QUpdateViewType.Values) Window.Browser.UpdateHtml(string.Empty, HtmlAction.RunOnStart, $"UpdateValuesBoard({JsonConvert.SerializeObject(obj)})");

            // True when at least one value is not NaN: values [NaN, 1.5] give true, and [NaN, NaN]
            // give false.
            var withoutNaN = plugin.QManager.GetPanel(obj.ID).Values.Any(p => !double.IsNaN(p.Value));
            if (viewType == QUpdateViewType.Full) Window.Browser.UpdateHtml(string.Empty, HtmlAction.RunOnStart, $"ReplaceBoard({JsonConvert.SerializeObject(obj)}, {JsonConvert.SerializeObject(withoutNaN)})");
        }

        /// <summary>
        /// Runs on each ticker elapse; this is the only place that recalculates board data.
        /// </summary>
        private void Ticker_OnTimeElapsed()
        {
            plugin.QManager.RecalculateData();
        }

        /// <summary>
        /// Hides the no-data view before drawing, so the first board added after a clear makes the
        /// board area visible again.
        /// </summary>
        private void QViewer_OnBoardAdded(QBoardView obj)
        {
            this.SkipNoDataView();
            Window.Browser.UpdateHtml(string.Empty, HtmlAction.RunOnStart, $"CreateBoard({JsonConvert.SerializeObject(obj)})");
        }

        /// <summary>
        /// Nothing happens unless the user answers Yes. The ticker stays stopped after clearing,
        /// until the settings callback or Populate starts it again.
        /// </summary>
        private void RemoveButtonViewController_Click(object sender, EventArgs e)
        {
            Application.Instance.Notifications.ShowConfirmation(loc._("Are you sure you want to clear all?"), result =>
            {
                if (result != MessageBoxResult.Yes) return;
                this.ticker.Stop();
                plugin.ClearAll();
                this.ShowNoDataView();
            });
        }

        /// <summary>
        /// Starts true, and the setter returns early on an unchanged value, so a restored setting
        /// equal to the current state sends no class change to the page.
        /// </summary>
        private bool isToolbarShown = true;
        private bool IsToolbarShown
        {
            get => this.isToolbarShown;
            set
            {
                if (this.isToolbarShown == value) return;
                this.isToolbarShown = value;

                if (value) Window.Browser.UpdateHtml($"panel", HtmlAction.EnableClass, $"withToolbar");
                else Window.Browser.UpdateHtml($"panel", HtmlAction.DisableClass, $"withToolbar");
            }
        }

        /// <summary>
        /// Applies the new range to every board the manager returns and reprocesses each one. When
        /// another board already shows the same symbol at the new range on the same connection,
        /// ProcessRequest skips that request.
        /// </summary>
        private void PeriodController_ValueChanged(ViewController viewController)
        {
            this.defaultPeriod = (Range)this.periodController.SelectedItem.Value;

            foreach (var request in plugin.QManager.GetAllModels())
            {
                request.Range = this.defaultPeriod;
                this.ProcessRequest(request);
            }
        }

        public sealed override IList<SettingItem> Settings
        {
            get
            {
                // Panel settings are built on top of the base list. The board list is stored as a
                // hidden group, so it is saved but not shown to the user.
                var settings = base.Settings;

                var requests = new List<SettingItem>();
                foreach (var request in this.sessionRequests)
                {
                    // Each board is stored as symbol, text color, range period and style name; the
                    // setter reads these same four keys back.
                    var items = new List<SettingItem>()
                    {
                        new SettingItemSymbol("symbol", request.Symbol),
                        new SettingItemColor("color", request.TextColor),
                        new SettingItemPeriod("range", request.Range.ValueType),
                        new SettingItemString("style", request.Style.Name),
                    };
                    requests.Add(new SettingItemGroup("request", items));
                }

                settings.Add(new SettingItemGroup("requestList", requests) { VisibilityMode = VisibilityMode.Hidden });
                settings.Add(new SettingItemBoolean("ShowConfirmationOnClosePanel", this.UseCloseConfirmation, 300)
                {
                    Text = loc._("Confirm on panel's close")
                });
                settings.Add(new SettingItemBoolean("ShowToolbar", this.IsToolbarShown, 200)
                {
                    Text = loc._("Show toolbar")
                });
                // The user can choose between 1 and 5 bars in steps of 1.
                settings.Add(new SettingItemInteger("QuantityOfBars", this.plugin.QManager.QuantityOfBars, 400)
                {
                    Text = loc._("Show last N bars"),
                    Minimum = 1,
                    Maximum = 5,
                    Increment = 1,
                });

                // One separator group is shared by both font items, so they are shown together.
                var separatorGroup = new SettingItemSeparatorGroup();
                settings.Add(new SettingItemFont("HeaderFont", this.plugin.QViewer.HeaderFont)
                {
                    Text = loc._("Header font"),
                    SeparatorGroup = separatorGroup,
                });
                settings.Add(new SettingItemFont("Font", this.plugin.QViewer.Font)
                {
                    Text = loc._("Font"),
                    SeparatorGroup = separatorGroup,
                });

                settings.Add(PriceInfo.GetPriceInfoSettings());
                // Saved hidden, so the setter can restore the drop-down's selection.
                settings.Add(new SettingItemPeriod("defaultPeriod", this.defaultPeriod.ValueType) { VisibilityMode = VisibilityMode.Hidden });
                return settings;
            }
            set
            {
                var dictionary = new SettingsHolder(value);

                PriceInfo.SetPriceInfoSettings(dictionary);

                // The shared close-confirmation flag is taken only when its ValueChangingReason is
                // ControlValue; any other reason leaves the static value unchanged.
                if (dictionary.TryGetValue("ShowConfirmationOnClosePanel", out
                    var setting) && setting.ValueChangingReason == SettingItemValueChangingReason.ControlValue)
                {
                    this.UseCloseConfirmation = (bool)setting.Value;
                }

                if (dictionary.TryGetValue("ShowToolbar", out setting)) this.IsToolbarShown = (bool)setting.Value;
                if (dictionary.TryGetValue("Font", out setting)) this.plugin.QViewer.Font = setting.Value as Font;
                if (dictionary.TryGetValue("HeaderFont", out setting)) this.plugin.QViewer.HeaderFont = setting.Value as Font;
                if (dictionary.TryGetValue("QuantityOfBars", out setting)) this.plugin.QManager.QuantityOfBars = (int)setting.Value;

                // Rebuilds sessionRequests from the saved groups but creates no boards; Populate
                // does that later. Each entry gets a new Guid and the Create type, and groups
                // whose value is not a list are skipped.
                if (dictionary.TryGetValue("requestList", out var requestsSetting) && requestsSetting.Value is List<SettingItem> requests)
                {
                    this.sessionRequests.Clear();
                    foreach (var requestSetting in requests)
                    {
                        var request = new Request(Guid.NewGuid(), QRequestType.Create);
                        if (requestSetting.Value is List<SettingItem> items)
                        {
                            var reqSetHolder = new SettingsHolder(items);
                            if (reqSetHolder.TryGetValue("symbol", out var reqSetting)) request.Symbol = reqSetting.Value as Symbol;
                            if (reqSetHolder.TryGetValue("color", out reqSetting)) request.TextColor = (Color)reqSetting.Value;
                            // An unknown period or style name yields null, so the request keeps
                            // its default range or style instead.
                            if (reqSetHolder.TryGetValue("range", out reqSetting))
                                request.Range = Range.GetRangeByPeriod((Period)reqSetting.Value) ?? request.Range;
                            if (reqSetHolder.TryGetValue("style", out reqSetting))
                                request.Style = BarItem.GetItemByName(reqSetting.Value.ToString()) ?? request.Style;

                            this.sessionRequests.Add(request);
                        }
                    }
                }

                if (dictionary.TryGetValue("defaultPeriod", out setting))
                {
                    // An unknown saved period falls back to Day1, and the drop-down is set to
                    // match so it shows the restored range.
                    this.defaultPeriod = Range.GetRangeByPeriod((Period)setting.Value) ?? Range.Day1;
                    this.periodController.SelectedItem = new ComboItem(this.defaultPeriod.Name, this.defaultPeriod);
                }

                // The base class receives the full list only after the panel-specific keys above
                // have been applied.
                base.Settings = value;
            }
        }

        /// <summary>
        /// Same items as Settings minus requestList, so a layout carries appearance and options but
        /// not the boards themselves.
        /// </summary>
        public sealed override IList<SettingItem> SettingsToLayout
        {
            get
            {
                var dictionary = (Dictionary<string, SettingItem>)new SettingsHolder(this.Settings);
                dictionary.Remove("requestList");
                return dictionary.Values.ToList();
            }
        }

        /// <summary>
        /// Stops the ticker before unhooking, then removes every handler that Initialize attached
        /// to the buttons, viewer and manager.
        /// </summary>
        public sealed override void Dispose()
        {
            this.ticker.Stop();
            this.removeButtonViewController.Click -= RemoveButtonViewController_Click;
            this.removeButtonViewController.Dispose();

            this.addQBoardButtonVC.Click -= AddQBoardButtonViewController_Click;
            this.addQBoardButtonVC.Dispose();

            this.addQBoardButtonOnNotFoundVC.Click -= AddQBoardButtonViewController_Click;
            this.addQBoardButtonOnNotFoundVC.Dispose();

            plugin.QViewer.OnBoardAdded -= QViewer_OnBoardAdded;
            plugin.QViewer.OnBoardRemoved -= QViewer_OnBoardRemoved;
            plugin.QViewer.OnBoardUpdated -= QViewer_OnBoardUpdated;

            this.plugin.QManager.OnBoardAdded -= QManager_OnBoardAdded;
            this.plugin.QManager.OnBoardRemoved -= QManager_OnBoardRemoved;
            this.plugin.QManager.OnBoardUpdated -= QManager_OnBoardUpdated;

            base.Dispose();
        }

        /// <summary>
        /// Two units wide and two units high.
        /// </summary>
        public sealed override Size DefaultSize => new Size(this.UnitSize.Width * 2, this.UnitSize.Height * 2);

        public sealed override void OnAsyncTimer()
        {
            base.OnAsyncTimer();
            // Each host timer call pushes the ticker once; recalculation happens only when its
            // handler runs.
            ticker.Push();
        }

        /// <summary>
        /// Clears every board and shows the no-data view, then either builds one board per symbol
        /// passed as PARAMETER or replays sessionRequests. The ticker starts only when at least one
        /// board exists.
        /// </summary>
        public sealed override void Populate(PluginParameters args = null)
        {
            this.isRePopulate = true;

            base.Populate(args);
            plugin.ClearAll();
            this.ShowNoDataView();

            if (args?.GetParam("PARAMETER") is IEnumerable<Symbol> symbols)
            {
                foreach (var symbol in symbols)
                {
                    // Boards made from passed symbols carry only a symbol; the range and style are
                    // whatever a new Request holds.
                    this.ProcessRequest(new Request(Guid.NewGuid(), QRequestType.Create) { Symbol = symbol });
                }
            }
            else
            {
                foreach (var request in this.sessionRequests)
                {
                    var rqBoard = plugin.QManager.GetPanel(request.Symbol, request.Range);
                    // Skips an entry when a different board already shows its symbol and range on
                    // the same connection, the same rule that ProcessRequest applies.
                    if (rqBoard != null && rqBoard.Id != request.ID &&
                        rqBoard.State.Symbol.ConnectionId == request.Symbol.ConnectionId) continue;

                    // The saved symbol is looked up again in Core, and entries whose symbol comes
                    // back Fake get no board but stay in the list.
                    request.Symbol = Core.Instance.GetSymbol(request.Symbol.CreateInfo());
                    if (request.Symbol.State == BusinessObjectState.Fake) continue;
                    plugin.CreateBoard(request);
                }
            }

            // Cleared before the early return, so removals outside Populate update sessionRequests
            // again even when no board was built.
            this.isRePopulate = false;
            if (plugin.QManager.IsEmpty()) return;
            ticker.Start();
        }

        /// <summary>
        /// Disables Clear all, clears the page data and shows the notfound element by removing its
        /// none class; SkipNoDataView reverses these steps.
        /// </summary>
        private void ShowNoDataView()
        {
            this.removeButtonViewController.Enabled = false;
            Window.Browser.UpdateHtml("", HtmlAction.RunOnStart, $"ClearData()");
            Window.Browser.UpdateHtml($"notfound", HtmlAction.DisableClass, $"none");
        }

        private void SkipNoDataView()
        {
            this.removeButtonViewController.Enabled = true;
            Window.Browser.UpdateHtml($"notfound", HtmlAction.EnableClass, $"none");
        }

        /// <summary>
        /// Opens the symbol lookup with a callback. Only the first selected symbol is used, and an
        /// empty or null selection does nothing.
        /// </summary>
        private void AddQBoardButtonViewController_Click(object sender, EventArgs e)
        {
            void _selectionCallback(IList<Symbol> arg)
            {
                var symbol = arg?.FirstOrDefault();
                if (symbol == null) return;

                Task.Factory.StartNew(() =>
                {
                    // Runs on a background task: the symbol is fetched again by id and connection
                    // before the settings screen is opened with a new Create request.
                    var sym = Core.Instance.GetSymbol(new GetSymbolRequestParameters() { SymbolId = symbol.Id }, symbol.ConnectionId);
                    this.CallQBoardCellSettingView(new Request(Guid.NewGuid(), QRequestType.Create) { Symbol = sym });
                });
            }

            var pluginParameters = new PluginParameters()
                .Add("CALLBACK", (Action<IList<Symbol>>)_selectionCallback)
                .Add("WINDOW_POSITION_TYPE", NativeWindowDefaultPositionType.View);

            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin()
            {
                Name = "SymbolsLookupPlugin",
                Parameters = pluginParameters,
            });
        }

        /// <summary>
        /// Opening runs through Window.InvokeAsync, so it can be called from the background task
        /// above. A null result from the screen is ignored; otherwise the request is processed and
        /// the ticker started.
        /// </summary>
        private void CallQBoardCellSettingView(Request request) => Window.InvokeAsync(() =>
        {
            void _callback(Request output)
            {
                if (output == null) return;

                this.ProcessRequest(output);
                this.ticker.Start();
            }

            var pluginParameters = new PluginParameters()
                .Add("CALLBACK", (Action<Request>)(_callback))
                .Add("Request", request);

            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin()
            {
                Name = QBOARD_SETTING_SCREEN_NAME,
                Parameters = pluginParameters,
            });

            return true;
        });

        /// <summary>
        /// Drops a request when another board with a different ID already shows the same symbol and
        /// range on the same connection. For example, a new request for a symbol at Day1 is dropped
        /// while a Day1 board for it exists, but an edit of that same board passes because the IDs
        /// match.
        /// </summary>
        private void ProcessRequest(Request request)
        {
            var rqBoard = plugin.QManager.GetPanel(request.Symbol, request.Range);
            if (rqBoard != null && rqBoard.Id != request.ID &&
                rqBoard.State.Symbol.ConnectionId == request.Symbol.ConnectionId) return;

            // Create requests build a new board; every other type changes an existing one.
            if (request.Type == QRequestType.Create) plugin.CreateBoard(request);
            else plugin.ChangeBoard(request);
        }

        public sealed override void UpdateSettings()
        {
            base.UpdateSettings();
            // Also refreshes the terminal settings object that was passed to both the manager and
            // the viewer at initialization.
            this.th.TerminalSettings.UpdateSettings();
        }

        public sealed override void Localize()
        {
            base.Localize();
            this.addQBoardButtonOnNotFoundVC.Text = loc._("Add quote panel");
            this.addQBoardButtonOnNotFoundVC.Tooltip = loc._("Add a new quote panel");

            this.addQBoardButtonVC.Text = loc._("Add quote panel");
            this.addQBoardButtonVC.Tooltip = loc._("Add a new quote panel");

            this.removeButtonViewController.Text = loc._("Clear all");
            this.removeButtonViewController.Tooltip = loc._("Clear all panels");

            // The drop-down is localized with this plugin's folder name, while every other text
            // goes through loc._.
            this.periodController.Localize(base.PluginInfo.FolderName);

            this.Window.Browser.UpdateHtml("nofound_main_text", HtmlAction.InnerHtml, loc._("No quote panels yet"));
            this.Window.Browser.UpdateHtml("onfound_additional_text", HtmlAction.InnerHtml, loc._("Create one and it will instantly appear in your quote board"));

            this.plugin.QViewer.Localize();
        }

        /// <summary>
        /// Collects the connection ids of every saved request's symbol without duplicates; a symbol
        /// with no dependency adds none.
        /// </summary>
        public override ConnectionDependency GetConnectionStateDependency()
        {
            var ids = new List<string>();

            foreach (var request in this.sessionRequests)
            {
                ids.AddRange(request.Symbol.GetConnectionStateDependency()?.DependentConnectionsIds ?? Array.Empty<string>());
            }

            return new ConnectionDependency
            {
                Behavior = ConnectionDependencyBehavior.WaitingStart,
                DependentConnectionsIds = ids.Distinct().ToArray(),
            };
        }
        #endregion Methods
    }
}
