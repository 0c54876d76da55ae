/*
 * Shows the trades of all connected accounts for a chosen date range in a table, reloading history
 * when the range changes and adding live trades that fall inside it. Initialize builds the toolbar
 * and sets up the table. Populate then restores the saved range, selects the matching combo entry
 * and either reloads the table itself or leaves the reload to the combo's change path.
 * PopulateTable cancels any running load, clears the table and asks each connection for history in
 * parallel, sending every received trade through Instance_TradeAdded, the same filter live trades
 * use. The shared range field and cancellation token source link these paths, and Initialize must
 * run before Populate because it creates both the toolbar items and the first range.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Services.Linking;
using TradingPlatform.PresentationLayer.Plugins.Services.Linking.EventArgs;
using TradingPlatform.PresentationLayer.Plugins.Services.Linking.Models.Scopes;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using TradingPlatform.PresentationLayer.Renderers.Table;
using TradingPlatform.PresentationLayer.Renderers.Toolbar;
using UsersAudit;

namespace TradesPanel
{
    /// <summary>
    /// Besides the table, the panel implements the linking interfaces so other panels can follow
    /// the account of the selected trade.
    /// </summary>
    public class TradesPanel : TablePlugin, ILinkable, ILinkingArgumentProvider
    {
        /// <summary>
        /// Registration metadata for the panel; the custom property flags the panel as one users
        /// may create by hand.
        /// </summary>
        public static PluginInfo GetInfo()
        {
            return new PluginInfo()
            {
                Name = "TradesPanel",
                Title = loc.key("Trades"),
                Group = PluginGroup.Portfolio,
                ShortName = "Trd",
                SortIndex = 30,
                HelpURL = "https://help.tradingplatform.example/portfolio-panels/trades",
                WindowParameters = new NativeWindowParameters(NativeWindowParameters.Panel)
                {
                    BrowserUsageType = BrowserUsageType.Native,
                },
                CustomProperties = new Dictionary<string, object>() { { "ALLOW_MANUAL_CREATION", true } },
            };
        }

        /// <summary>
        /// Default row cap set in Initialize; the RowsLimit setting can change it, with a minimum
        /// of 10.
        /// </summary>
        private const int TABLE_ROW_LIMIT = 10000;
        protected ToolBarRenderer toolBarRenderer;
        /// <summary>
        /// Range combo built from AllowedRanges; its last entry, Custom, is the one that holds
        /// absolute periods.
        /// </summary>
        protected ToolbarRendererComboBoxItem rangeController;
        private ToolBarRendererLabelItem processingTextToolbarItem;
        private ToolBarRendererButtonItem customFromDateButton;
        private ToolBarRendererButtonItem customToDateButton;
        private ToolBarRendererButtonItem loadTradesButton;
        private ToolBarRendererButtonItem exportTradesToJournalButton;
        private readonly NativeMenuItem reloadFromServerMenuItem;
        /// <summary>
        /// Active period shared by the combo, the custom date buttons, the Load button, the history
        /// load and the live-trade filter. Relative ranges are recomputed with Update before From
        /// and To are read.
        /// </summary>
        private DateTimeRange range;
        /// <summary>
        /// Belongs to the latest history load only; each PopulateTable call replaces it, and
        /// Dispose cancels it.
        /// </summary>
        private CancellationTokenSource populateTableCancelationTokenSource;
        /// <summary>
        /// Owns the time column's format; every new row is given its current format, and format
        /// changes are pushed to existing rows.
        /// </summary>
        private TimeAdditionalColumnSettings timeAdditionalColumnSettings;

        public TradesPanel() : base()
        {
            // Created in the constructor because the field is readonly; its caption is filled in
            // Localize.
            this.reloadFromServerMenuItem = new NativeMenuItem() { Action = OnReloadFromServerClicked };
        }

        public override Size DefaultSize
        {
            // Three layout units wide and one unit high.
            get { return new Size(this.UnitSize.Width * 3, this.UnitSize.Height); }
        }

        protected override TradingPlatform.PresentationLayer.Renderers.Table.TableItem AssociatedTableItem
        {
            get { return new TradesTableItem(); }
        }

        public override Symbol CurrentSymbol
        {
            get
            {
                // The first selected row's symbol takes priority, so linked panels follow the
                // selection. Before the table exists or when nothing is selected, the base symbol
                // is returned.
                if (this.table != null && this.table.SelectedItems.Count > 0)
                    return this.table.SelectedItems[0].CurrentSymbol;

                return base.CurrentSymbol;
            }
            set
            {
                // Only the base value is stored; the getter still prefers the selected row
                // whenever there is one.
                base.CurrentSymbol = value;
            }
        }

        public override IList<TradingPlatform.BusinessLayer.SettingItem> Settings
        {
            get
            {
                // Each read appends the two panel-specific items to the list returned by the base
                // settings.
                IList<TradingPlatform.BusinessLayer.SettingItem> baseList = base.Settings;
                baseList.Add(new TradingPlatform.BusinessLayer.SettingItemInteger("RowsLimit", this.table.RowsLimit)
                {
                    Text = loc._("Rows limit"),
                    SortIndex = 11,
                    Minimum = 10
                });

                #region Range controller settings

                // The range is saved so a workspace restores its period, but it is hidden from the
                // settings dialog.
                baseList.Add(new TradingPlatform.BusinessLayer.SettingItemRangeSelector("Range", this.range)
                {
                    VisibilityMode = VisibilityMode.Hidden
                });

                #endregion
                return baseList;
            }
            set
            {
                // Turns the incoming list into a lookup by setting name so the two panel-specific
                // items can be found.
                Dictionary<string, TradingPlatform.BusinessLayer.SettingItem> settings = new TradingPlatform.BusinessLayer.SettingsHolder(value);

                base.Settings = value;

                if (settings.TryGetValue("RowsLimit", out var setting))
                {
                    // The value is cast directly to int, matching the integer setting written by
                    // the getter.
                    this.table.RowsLimit = (int)setting.Value;
                }

                if (settings.TryGetValue("Range", out setting))
                {
                    // A value of any other type is ignored and the current range is kept.
                    if (setting.Value is DateTimeRange dtrange)
                    {
                        this.range = dtrange;
                    }
                }
            }
        }

        protected override ToolBarRenderer TopToolBar
        {
            get { return this.toolBarRenderer; }
        }

        public string ProcessingText
        {
            set
            {
                // The label exists only after Initialize, and the background load calls this
                // setter through progress reports, so the guard skips updates that arrive too
                // early. BGisDirty asks the toolbar to repaint with the new text.
                if (this.processingTextToolbarItem != null)
                {
                    this.processingTextToolbarItem.Text = value;
                    this.toolBarRenderer?.BGisDirty();
                }
            }
        }

        public override void Initialize()
        {
            base.Initialize();

            // Must exist before any row is built, because Instance_TradeAdded reads its current
            // format for each new trade.
            this.timeAdditionalColumnSettings = new TimeAdditionalColumnSettings();
            this.timeAdditionalColumnSettings.TimeFormatChanged += TimeFormatChanged;

            // Live trades reach Instance_TradeAdded for the panel's whole life; Dispose removes
            // the handler.
            Core.Instance.TradeAdded += Instance_TradeAdded;
            // The starting range is the first value returned by AllowedRanges.
            this.range = AllowedRanges().Values.First();

            this.toolBarRenderer = new ToolBarRenderer(this.Window);

            this.toolBarRenderer.AddItem(this.rangeController = new ToolbarRendererComboBoxItem()
            {
                Width = 95,
                Height = 20,
                TextCorrectionY = -2,
                Padding = 5
            });
            this.rangeController.ValueChanged += RangeController_ValueChanged;

            List<ComboItem> items = new List<ComboItem>();

            // AllowedRanges builds new range objects on every call, so these combo values are
            // separate from the range picked above. Each key becomes the entry's visible label.
            foreach (var pair in AllowedRanges())
            {
                var item = new ComboItem(pair.Key, pair.Value);

                items.Add(item);
            }

            this.rangeController.Items = items;

            #region Toolbar buttons

            // The From, To and Load buttons start hidden; RangeController_ValueChanged shows them
            // only while an absolute range is selected.
            this.toolBarRenderer.AddItem(this.customFromDateButton = new ToolBarRendererButtonItem
            {
                Width = 95,
                Height = 20,
                TextCorrectionY = -2,
                Padding = 5,
                ContentType = ToolBarRendererButtonItemContentType.TextOnly,
                FontBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.PrimaryTextColor),
                Visible = false
            });
            this.customFromDateButton.OnMouseClick += FromDateButton_OnMouseClick;

            this.toolBarRenderer.AddItem(this.customToDateButton = new ToolBarRendererButtonItem
            {
                Width = 95,
                Height = 20,
                TextCorrectionY = -2,
                Padding = 5,
                ContentType = ToolBarRendererButtonItemContentType.TextOnly,
                FontBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.PrimaryTextColor),
                Visible = false

            });
            this.customToDateButton.OnMouseClick += ToDateButton_OnMouseClick;

            this.toolBarRenderer.AddItem(this.loadTradesButton = new ToolBarRendererButtonItem
            {
                Width = 95,
                Height = 20,
                TextCorrectionY = -2,
                Padding = 5,
                ContentType = ToolBarRendererButtonItemContentType.TextOnly,
                FontBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.PrimaryTextColor),
                Text = loc._("Load").ToUpper(),
                Visible = false
            });
            this.loadTradesButton.OnMouseClick += LoadTradesButton_OnMouseClick;

            // Clicking sends the table's trades through ExportTradesToJournalButton_OnMouseClick
            // after a confirmation.
            this.toolBarRenderer.AddItem(this.exportTradesToJournalButton = new ToolBarRendererButtonItem
            {
                Width = 95,
                Height = 20, 
                TextCorrectionY = -2,
                Padding = 5,
                ContentType = ToolBarRendererButtonItemContentType.TextOnly,
                FontBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.PrimaryTextColor),
                Text = loc._("Export to Journal").ToUpper(),
                Visible = false
            });
            this.exportTradesToJournalButton.OnMouseClick += ExportTradesToJournalButton_OnMouseClick;
            #endregion

            // Status label that stretches over the remaining width; ProcessingText writes loading
            // progress here.
            this.toolBarRenderer.AddItem(this.processingTextToolbarItem = new ToolBarRendererLabelItem
            {
                Height = 16,
                HorizontalAligment = ToolBarRendererBaseItemHorizontalAligment.Stretch,
                ForeColor = Color.FromArgb(50, 219, 135),
                Padding = 5
            });

            // Gives the date buttons text from the starting range so they are correct the first
            // time they are shown.
            UpdateCustomButtons();

            this.AllowDataExport = true;
            this.AlertsAllowed = true;

            // Descending order on column 1 puts the newest trades at the top.
            this.table.Asc = false;
            this.table.AllowShowUnit = true;
            this.table.SortIndex = 1; // Time column
            // The same limit CheckTradesAmount uses to cut oversized batches.
            this.table.RowsLimit = TABLE_ROW_LIMIT;

            // Whether this item is enabled is decided each time in ShowContextMenu.
            this.table.ContextMenuItems.Add(this.reloadFromServerMenuItem);

            this.table.columns[TradesTableItem.TIME_COLUMN_INDEX].AdditionalSettings = this.timeAdditionalColumnSettings;

            this.ApplyFactorySettings();

            // Linking is limited to the symbol and account scopes, with the table serving as the
            // linking source.
            RegisterService<LinkingPluginService>(s =>
            {
                s.AllowedScopes = new LinkingScope[] { LinkingScope.Symbol, LinkingScope.Account };
            }).UseTableAsSource();
        }

        public override void Populate(PluginParameters args = null)
        {
            base.Populate(args);

            if (args != null)
            {
                // ShowToolBar is applied only when the parameter is a bool; other values leave the
                // toolbar as it is.
                var showToolBar = args.GetParam("ShowToolBar");
                if (showToolBar is bool)
                {
                    var show = (bool)showToolBar;
                    this.ShowToolBar = show;
                }
            }

            // A range passed in the parameters replaces the saved one through a new instance built
            // from it.
            var argRange = args?.GetParam("range") as DateTimeRange;
            if (argRange != null)
            {
                this.range = new DateTimeRange(argRange);
            }

            bool updateTable = true;

            // Absolute periods are stored in the last combo entry, Custom, so the lookup below can
            // match them. This depends on Custom being the last entry.
            if (this.range.RangeType == DateTimeRangeType.AbsolutePeriod)
            {
                this.rangeController.Items.Last().Value = this.range;
            }

            // Falls back to the first entry when no combo value matches the current range.
            var selection = this.rangeController.Items.FirstOrDefault(it => (DateTimeRange)it.Value == this.range) ?? this.rangeController.Items.FirstOrDefault();

            // When the selection changes, a reload here is kept only for absolute ranges; for
            // relative ones the reload is left to the combo's change path. If the selection is
            // already correct, for example a saved Today range with Today shown, updateTable stays
            // true and the table loads below.
            if (selection != this.rangeController.SelectedItem)
            {
                this.rangeController.SelectedItem = selection;

                updateTable = this.range.RangeType == DateTimeRangeType.AbsolutePeriod;
            }

            if (updateTable)
            {
                this.PopulateTable(forceReload: false);
            }

        }

        public override void Localize()
        {
            // The panel owns this menu item, so its caption is refreshed on every localization
            // pass.
            reloadFromServerMenuItem.Text = loc._("Reload from server");

            base.Localize();
        }

        public override void Dispose()
        {
            // Cancelling the running load makes its callbacks stop at their next token check, so
            // no rows are added after disposal.
            this.populateTableCancelationTokenSource?.Cancel();

            Core.Instance.TradeAdded -= Instance_TradeAdded;

            this.DataObjectFilter = null;

            if (this.timeAdditionalColumnSettings != null)
            {
                this.timeAdditionalColumnSettings.TimeFormatChanged -= TimeFormatChanged;
            }

            base.Dispose();
        }

        public override void UpdateSettings()
        {
            base.UpdateSettings();

            // Repaints every row so changed settings show at once.
            this.table?.UpdateAllItems(false, null);
        }

        protected override void OnLayoutUpdated()
        {
            base.OnLayoutUpdated();

            if (this.table != null)
            {
                // The table is pushed down 30 pixels while the toolbar is shown, which matches the
                // toolbar height set below.
                this.table.Layout.Margin = this.NonClientMargin.AddTop(this.ShowToolBar ? 30 : 0);
            }

            if (this.toolBarRenderer != null)
            {
                this.toolBarRenderer.Layout.VerticalAlignment = NativeVerticalAlignment.Top;
                this.toolBarRenderer.Layout.Margin = this.NonClientMargin;
                this.toolBarRenderer.Layout.Height = 30;
                this.toolBarRenderer.Padding = new NativeThickness(5, 5, 5, 5);
            }
        }

        protected override void ShowContextMenu(NativeContextMenu contextMenu)
        {
            // Enabled only when at least one live connection allows reloading from the server, the
            // same condition PopulateTable applies when forceReload is true.
            this.reloadFromServerMenuItem.Enabled = Core.Instance.Connections.Connected.Any(c => c.TradesHistoryMetadata.AllowReloadFromServer);

            base.ShowContextMenu(contextMenu);
        }

        /// <summary>
        /// Handles both live trades and trades from history loads. The panel filter runs first,
        /// then the range bounds, and both bounds are inclusive.
        /// </summary>
        protected void Instance_TradeAdded(Trade obj)
        {
            if (this.DataObjectFilter != null && !this.DataObjectFilter(obj))
                return;

            // Recomputes a relative range so that, for example, Today keeps matching trades after
            // midnight; a trade from yesterday evening then falls before From and is dropped.
            this.range.Update();
            DateTime from = this.range.From;
            DateTime to = this.range.To;

            if (obj.DateTime < from)
                return;
            if (obj.DateTime > to)
                return;

            this.table.AddItem(new TradesTableItem(obj, this.timeAdditionalColumnSettings.CurrentTimeFormat));
        }

        /// <summary>
        /// Sets the new format on each existing row and then repaints all rows so the time column
        /// shows it.
        /// </summary>
        private void TimeFormatChanged()
        {
            foreach (var row in this.table.RowsArray)
            {
                if (row.item is TradesTableItem tradesTableItem)
                    tradesTableItem.TimeFormat = this.timeAdditionalColumnSettings.CurrentTimeFormat;
            }

            this.table?.UpdateAllItems(false, null);
        }

        private void ExportTradesToJournalButton_OnMouseClick(ToolBarRendererBaseItem obj)
        {
            // An empty table stops the export with an error before any confirmation is shown.
            if (table.RowsArray.Count == 0)
            {
                Application.Instance.Notifications.ShowError(loc._("There are no trades to export."));
                return;
            }

            Application.Instance.Notifications.ShowMessageBox(new MessageBoxParameters
            {
                Buttons = MessageBoxButton.YesNo,
                Message = loc._("Do you really want to export your trades into Trading Journal?"),
                Callback = result =>
                {
                    if (result == MessageBoxResult.Yes)
                    {
                        try
                        {
                            // Rows whose trade has no symbol or no account are skipped. Dates are
                            // written in the invariant sortable pattern yyyy-MM-ddTHH:mm:ss with Z
                            // appended. Missing net P&L, gross P&L or fee values become 0, and any
                            // side other than Buy is sent as "Sell".
                            var userTradesInfoRequest = table
                                .GetRows<TradesTableItem>()
                                .Select(tradeRow => tradeRow.item.DataObject)
                                .OfType<Trade>()
                                .Where(trade => trade.Symbol != null)
                                .Where(trade => trade.Account != null)
                                .Select(trade => new UserTradeInfoImport
                                {
                                    tradeId = trade.Id,
                                    date = trade.DateTime.ToString("s", System.Globalization.CultureInfo.InvariantCulture) + "Z",
                                    symbolName = trade.Symbol.Name,
                                    accountName = trade.Account.Name,
                                    price = trade.Price,
                                    quantity = trade.Quantity,
                                    side = trade.Side == Side.Buy ? "Buy" : "Sell",
                                    pnl = trade.NetPnl?.Value ?? 0d,
                                    grossPnl = trade.GrossPnl?.Value ?? 0d,
                                    fee = trade.Fee?.Value ?? 0d,
                                })
                                .ToArray();

                            // A manager is created for each export from the licence access token,
                            // and the send uses CancellationToken.None, so it cannot be cancelled.
                            var userAuditManager = new UsersAuditManager("https://gateway.tradingplatform.example/", Core.Instance.Licences.AccessToken);
                            userAuditManager.SendTradeInfo(userTradesInfoRequest, CancellationToken.None);

                            // This notice appears only when building and sending finish without an
                            // exception; a failure is only logged.
                            Application.Instance.Notifications.ShowNotification("Export trades", "complete");
                        }
                        catch (Exception ex)
                        {
                            Core.Instance.Loggers.Log(ex);
                        }
                    }
                }
            }, this.ID);
        }

        private void LoadTradesButton_OnMouseClick(ToolBarRendererBaseItem obj)
        {
            // A custom range whose start is later than its end is rejected before any request is
            // made.
            if (range.From > range.To)
            {
                Application.Instance.Notifications.ShowError("Incorrect dates!");
                return;
            }

            // The only step that loads a custom range; picking dates by itself just updates the
            // buttons.
            PopulateTable(forceReload : false);
        }

        private void ToDateButton_OnMouseClick(ToolBarRendererBaseItem obj)
        {
            // The date picker opens at the button's bottom-left corner in screen coordinates.
            Point point = this.toolBarRenderer.PointToScreen(this.customToDateButton.ClientRectangle.Left, this.customToDateButton.ClientRectangle.Bottom);

            PluginParameters parameters = new PluginParameters().Add("POSITION", point).Add("UPDATE_ACTION", new Action<DateTime>((dt) =>
            {
                // Choosing the date that is already the end changes nothing.
                if (dt == this.range.To)
                    return;

                // The chosen day is stretched to its last tick in the selected time zone and then
                // converted to UTC. Picking a day D gives an end of D 23:59:59.9999999 local time,
                // so trades on D itself are kept.
                dt = dt.Date.AddDays(1).AddTicks(-1);
                dt = Core.Instance.TimeUtils.ConvertFromSelectedTimeZoneToUTC(dt);
                this.range.SetRange(this.range.From, dt);

                UpdateCustomButtons();
            })).Add("PARAMETER", Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone(this.range.To).Date);

            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin() { Name = "DatePickerPopupPlugin", Parameters = parameters });
        }

        private void FromDateButton_OnMouseClick(ToolBarRendererBaseItem obj)
        {
            Point point = this.toolBarRenderer.PointToScreen(this.customFromDateButton.ClientRectangle.Left, this.customFromDateButton.ClientRectangle.Bottom);

            PluginParameters parameters = new PluginParameters().Add("POSITION", point).Add("UPDATE_ACTION", new Action<DateTime>((dt) =>
            {
                if (dt == this.range.To)
                    return;

                // The start becomes midnight of the chosen day in the selected time zone,
                // converted to UTC. The table stays as it is until Load is clicked.
                dt = Core.Instance.TimeUtils.ConvertFromSelectedTimeZoneToUTC(dt.Date);
                this.range.SetRange(dt, this.range.To);

                UpdateCustomButtons();
            })).Add("PARAMETER", Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone(this.range.From).Date);

            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin() { Name = "DatePickerPopupPlugin", Parameters = parameters });
        }

        private void RangeController_ValueChanged()
        {
            // The combo entry's own range object becomes the panel's range, so later SetRange
            // calls from the date buttons also change the Custom entry's value.
            DateTimeRange range = (DateTimeRange)this.rangeController.SelectedItem.Value;

            // An absolute range only refreshes the button texts and waits for Load; any other
            // range type reloads right away.
            if (range.RangeType == DateTimeRangeType.AbsolutePeriod)
            {
                this.range = range;
                UpdateCustomButtons();
            }
            else
            {
                this.range = range;
                PopulateTable(forceReload: false);
            }

            // The custom date controls are visible exactly while an absolute range is selected.
            this.customFromDateButton.Visible = this.customToDateButton.Visible = this.loadTradesButton.Visible = range.RangeType == DateTimeRangeType.AbsolutePeriod;
        }

        private void OnReloadFromServerClicked(NativeMenuItem item)
        {
            PopulateTable(forceReload: true);
        }

        private static Dictionary<string, DateTimeRange> AllowedRanges()
        {
            // Each call builds fresh objects. The Custom entry defaults to the seven days before
            // the current UTC time, and the keys are shown as combo labels.
            return new Dictionary<string, DateTimeRange>
            {
                ["Today"] = new DateTimeRange(Period.DAY1, DateTimeRangeType.RelativeStart),
                ["Yesterday"] = new DateTimeRange(Period.DAY1, Period.DAY1, type: DateTimeRangeType.RelativeStart),
                ["Last 7 Days"] = new DateTimeRange(Period.WEEK1, DateTimeRangeType.RelativeEnd),
                ["This Month"] = new DateTimeRange(Period.MONTH1, DateTimeRangeType.RelativeStart),
                ["Last Month"] = new DateTimeRange(Period.MONTH1, DateTimeRangeType.RelativeEnd),
                ["Custom"] = new DateTimeRange(DateTime.UtcNow.AddDays(-7), DateTime.UtcNow)
            };
        }

        private void UpdateCustomButtons()
        {
            // Bounds are kept in UTC but shown in the selected time zone using the culture's short
            // date format.
            this.customFromDateButton.Text = Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone(this.range.From).ToShortDateString();
            this.customToDateButton.Text = Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone(this.range.To).ToShortDateString();
            this.toolBarRenderer.BGisDirty();
        }

        protected virtual void PopulateTable(bool forceReload)
        {
            // Stops the previous load's callbacks at their token checks before its source is
            // disposed and replaced.
            if (this.populateTableCancelationTokenSource != null)
            {
                this.populateTableCancelationTokenSource.Cancel();
                this.populateTableCancelationTokenSource.Dispose();
            }
            this.populateTableCancelationTokenSource = new CancellationTokenSource();

            // A forced reload asks only connections that allow reloading from the server; a normal
            // load asks every connected connection.
            var connections = Core.Instance.Connections.Connected
                .Where(c => !forceReload || c.TradesHistoryMetadata.AllowReloadFromServer)
                .ToArray();
            // With no connection to ask, the table and status text are cleared and no background
            // work starts.
            if (!connections.Any())
            {
                this.table.SaveGroupsState();
                this.table.ClearAll();
                this.ProcessingText = null;
                return;
            }

            this.ProcessingText = loc._("Loading trades...");

            // The range is resolved once on the calling thread, and every connection's request
            // uses these captured bounds.
            this.range.Update();
            DateTime from = this.range.From;
            DateTime to = this.range.To;

            var token = this.populateTableCancelationTokenSource.Token;
            // The load runs on a background task tied to the new token, so the UI thread is not
            // blocked.
            Task.Factory.StartNew(() =>
            {
                try
                {
                    // Group state is saved before clearing, and drawing stays suspended until the
                    // last connection reports it has finished.
                    this.table.SaveGroupsState();
                    this.table.SuspendDrawing = true;
                    this.table.ClearAll();

                    // Holds one progress reporter per connection and combines their messages into
                    // the status label.
                    var gProgress = new GroupedProgress(connections, token, (e) => { this.ProcessingText = e; });
                    int finishedCounter = 0;
                    // Requests go to all connections at once; cancelling the token stops
                    // connections that have not started yet.
                    Parallel.ForEach(connections, new ParallelOptions() { CancellationToken = token }, (connection) =>
                    {
                        try
                        {
                            if (token.IsCancellationRequested)
                                return;

                            // The callback gets trades in batches with an isFinished flag, so for
                            // each connection it can run more than once before the final call.
                            Core.Instance.GetTrades(
                                new TradesHistoryRequestParameters()
                                {
                                    From = from,
                                    To = to,
                                    CancellationToken = token,
                                    Progress = gProgress.progressCache[connection],
                                    ForceReload = forceReload,
                                }, (trades, isFinished) =>
                                {
                                    try
                                    {
                                        if (token.IsCancellationRequested)
                                            return;

                                        // Each batch is cut to the row limit on its own. With the
                                        // default limit of 10000, a batch of 12000 shows an error
                                        // and keeps the 10000 earliest trades.
                                        trades = CheckTradesAmount(trades);

                                        foreach (var trade in trades)
                                        {
                                            // History goes through the same filter and range check
                                            // as live trades, so the captured bounds are checked
                                            // again against the freshly updated range.
                                            this.Instance_TradeAdded(trade);

                                            if (token.IsCancellationRequested)
                                                return;
                                        }

                                        if (isFinished)
                                        {
                                            // Only the callback that sees the counter reach the
                                            // connection count does the final regroup, resort and
                                            // redraw; every other finished callback skips it.
                                            if (Interlocked.Increment(ref finishedCounter) == connections.Length)
                                            {
                                                this.table.Regroup();
                                                this.table.SuspendDrawing = false;
                                                this.table.Resort();
                                                // Give a bit time to layout, because after ProcessingText clear we request re-layout
                                                Thread.Sleep(1);
                                                (gProgress as IProgress<string>)?.Report(string.Empty);

                                                // Only the last finishing callback clears the status
                                                // text and disposes the shared progress object.
                                                gProgress?.Dispose();
                                            }
                                        }
                                    }
                                    catch (Exception exc)
                                    {
                                        Core.Instance.Loggers.Log(exc);
                                    }
                                }, connection.Id);
                        }
                        catch (Exception exc)
                        {
                            // An error from one connection's request is logged, and the other
                            // connections keep loading.
                            Core.Instance.Loggers.Log(exc);
                        }
                    });
                }
                catch (Exception exc)
                {
                    Core.Instance.Loggers.Log(exc);
                }
            }, token);
        }

        protected IList<Trade> CheckTradesAmount(IList<Trade> trades)
        {
            // Compares the batch size with the table's current limit, which the user can change in
            // settings.
            if (trades.Count > this.table.RowsLimit)
            {
                Application.Instance.Notifications.ShowError(loc._($"Total amount of trades ({trades.Count}) is more than current limit for Trades panel ({this.table.RowsLimit}). Only first {this.table.RowsLimit} trades will be displayed."));

                // Sorting by time before Take keeps the earliest trades when a batch is cut.
                trades = trades.OrderBy(t => t.DateTime).Take(this.table.RowsLimit).ToList(); // when using a ton of trades, using a lot of memory also slows down table Sorting
            }

            return trades;
        }

        public override ConnectionDependency GetConnectionStateDependency()
        {
            return ConnectionDependency.TotalDependency;
        }

        #region ILinkable

        /// <summary>
        /// Linking state and its change event are handed to the service registered in Initialize.
        /// </summary>
        public LinkingState LinkingState => GetService<LinkingPluginService>().LinkingState;

        public event EventHandler<LinkingEntityEventArgs> LinkingStateChanged
        {
            add => GetService<LinkingPluginService>().LinkingStateChanged += value;
            remove => GetService<LinkingPluginService>().LinkingStateChanged -= value;
        }

        #endregion

        #region ILinkingArgumentProvider

        public bool TryGetLinkingArgument(LinkingScope scope, out object argument)
        {
            argument = null;

            // For the account scope the method returns true even when nothing is selected, leaving
            // the argument null. When a trade row is selected, its account is the argument. Other
            // scopes return false.
            if (scope is AccountLinkingScope)
            {
                var item = Table?.SelectedItems?.FirstOrDefault();
                if (item is TradesTableItem tableItem)
                {
                    if (tableItem.DataObject is Trade trade)
                    {
                        argument = trade.Account;
                    }
                }

                return true;
            }

            return false;
        }

        #endregion
    }
}
