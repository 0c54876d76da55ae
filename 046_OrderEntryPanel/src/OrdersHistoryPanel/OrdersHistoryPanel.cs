/*
 * Shows a table of historical orders gathered from every connected connection over a selectable
 * date range, and keeps adding orders the core reports later. Initialize builds the toolbar and
 * subscribes to core and time-format events. The toolbar holds a range combo box, two custom date
 * buttons, a Load button and a status label. Populate selects the combo item that matches the
 * stored range: a preset range reloads at once, while the Custom range waits for Load.
 * PopulateTable cancels any earlier load and fetches history per connection in parallel on a
 * background task, sending each order through the same handler that live additions use, so
 * DataObjectFilter applies to both. The range and rows limit persist through Settings, and the
 * selected row supplies account and order-parameter linking arguments.
 */
namespace OrdersHistoryPanel
{
    using System;
    #region Referenced assemblies
    using System.Collections.Generic;
    using System.Drawing;
    using System.Linq;
    using System.Threading;
    using System.Threading.Tasks;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Utils;
    using TradingPlatform.PresentationLayer.Plugins;
    using TradingPlatform.PresentationLayer.Plugins.Helpers;
    using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
    using TradingPlatform.PresentationLayer.Plugins.Services.Linking;
    using TradingPlatform.PresentationLayer.Plugins.Services.Linking.EventArgs;
    using TradingPlatform.PresentationLayer.Plugins.Services.Linking.Models.Scopes;
    using TradingPlatform.PresentationLayer.Renderers.Table;
    using TradingPlatform.PresentationLayer.Renderers.Toolbar;
    #endregion

    public sealed class OrdersHistoryPanel : TablePlugin, ILinkable, ILinkingArgumentProvider
    {
        /// <summary>
        /// Rows limit set in Initialize; a saved "RowsLimit" value applied through the Settings
        /// setter replaces it, and the settings editor allows no less than 10.
        /// </summary>
        private const int TABLE_ROW_LIMIT = 10000;

        private ToolBarRenderer toolBarRenderer;
        private ToolbarRendererComboBoxItem rangeController;
        private ToolBarRendererButtonItem customFromDateButton;
        private ToolBarRendererButtonItem customToDateButton;
        private ToolBarRendererButtonItem loadTradesButton;
        private ToolBarRendererLabelItem processingTextToolbarItem;

        /// <summary>
        /// Date range shared by the combo box handler, both date pickers, the Load button and
        /// PopulateTable; it is saved under the hidden "Range" setting.
        /// </summary>
        private DateTimeRange range;
        /// <summary>
        /// Token source of the load in progress; each PopulateTable cancels and disposes the
        /// previous one before creating its own, and Dispose cancels the last one.
        /// </summary>
        private CancellationTokenSource populateTableCancelationTokenSource;

        private TimeAdditionalColumnSettings timeAdditionalColumnSettings;

        public static PluginInfo GetInfo()
        {
            return new PluginInfo
            {
                Name = "OrdersHistoryPanel",
                Title = loc.key("Orders history"),
                Group = PluginGroup.Portfolio,
                ShortName = "OrH",
                SortIndex = 40,
                HelpURL = "https://help.mitano.com/portfolio-panels/orders-history",
                WindowParameters = new NativeWindowParameters(NativeWindowParameters.Panel) { BrowserUsageType = BrowserUsageType.Charts },
                CustomProperties = new Dictionary<string, object> { { "ALLOW_MANUAL_CREATION", true } }
            };
        }

        /// <summary>
        /// Follows the first selected row when any row is selected, and otherwise falls back to the
        /// base symbol; the setter only forwards to the base.
        /// </summary>
        public override Symbol CurrentSymbol
        {
            get
            {
                if (table != null && table.SelectedItems.Count > 0)
                    return table.SelectedItems[0].CurrentSymbol;

                return base.CurrentSymbol;
            }
            set
            {
                base.CurrentSymbol = value;
            }
        }

        protected override TableItem AssociatedTableItem => new OrderHistoryTableItem();

        public override Size DefaultSize => new Size(UnitSize.Width * 3, UnitSize.Height);

        public override IList<SettingItem> Settings
        {
            get
            {
                IList<SettingItem> settings = base.Settings;
                settings.Add(new SettingItemInteger("RowsLimit", this.table.RowsLimit)
                {
                    Text = loc._("Rows limit"),
                    SortIndex = 11,
                    Minimum = 10
                });
                settings.Add(new SettingItemRangeSelector("Range", this.range)
                {
                    VisibilityMode = VisibilityMode.Hidden
                });
                return settings;
            }
            set
            {
                // Base settings are applied first, then the panel's own "RowsLimit" and "Range"
                // are picked out of the same list by name.
                var d = new SettingsHolder(value);
                base.Settings = value;

                if (d.TryGetValue("RowsLimit", out var r))
                    table.RowsLimit = (int)r.Value;
                // A "Range" value that is not a DateTimeRange is ignored and the current range
                // stays.
                if (d.TryGetValue("Range", out var range))
                {
                    if (range.Value is DateTimeRange si)
                        this.range = si;
                }
            }
        }

        protected override ToolBarRenderer TopToolBar => this.toolBarRenderer;

        /// <summary>
        /// Write-only; it updates the status label and marks the toolbar for repaint, and does
        /// nothing before Initialize has created the label. The load's progress callback writes
        /// here from the background task.
        /// </summary>
        private string ProcessingText
        {
            set
            {
                if (processingTextToolbarItem != null)
                {
                    processingTextToolbarItem.Text = value;
                    toolBarRenderer?.BGisDirty();
                }
            }
        }

        public override void Initialize()
        {
            base.Initialize();

            Core.Instance.OrdersHistoryAdded += Instance_OrdersHistoryAdded;
            this.timeAdditionalColumnSettings = new TimeAdditionalColumnSettings();
            this.timeAdditionalColumnSettings.TimeFormatChanged += this.TimeFormatChanged;

            // Defaults to the first AllowedRanges entry, the "Today" preset; a range saved through
            // Settings replaces it.
            range = AllowedRanges().Values.First();

            toolBarRenderer = new ToolBarRenderer(Window);

            this.toolBarRenderer.AddItem(rangeController = new ToolbarRendererComboBoxItem
            {
                Width = 95,
                Height = 20,
                TextCorrectionY = -2,
                Padding = 5
            });
            rangeController.ValueChanged += RangeController_ValueChanged;

            // Each combo item carries its own DateTimeRange from a fresh AllowedRanges dictionary,
            // so Populate can replace the value of the last (Custom) item without touching the
            // presets.
            var items = new List<ComboItem>();
            foreach (var allowedRange in AllowedRanges())
            {
                var item = new ComboItem(allowedRange.Key, allowedRange.Value);
                items.Add(item);
            }
            rangeController.Items = items;

            // The two date buttons and Load start hidden; RangeController_ValueChanged shows them
            // only while Custom is selected.
            toolBarRenderer.AddItem(customFromDateButton = new ToolBarRendererButtonItem
            {
                Width = 95,
                Height = 20,
                TextCorrectionY = -2,
                Padding = 5,
                ContentType = ToolBarRendererButtonItemContentType.TextOnly,
                FontBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.PrimaryTextColor),
                Visible = false
            });
            customFromDateButton.OnMouseClick += FromDateButton_OnMouseClick;

            toolBarRenderer.AddItem(customToDateButton = new ToolBarRendererButtonItem
            {
                Width = 95,
                Height = 20,
                TextCorrectionY = -2,
                Padding = 5,
                ContentType = ToolBarRendererButtonItemContentType.TextOnly,
                FontBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.PrimaryTextColor),
                Visible = false
            });
            customToDateButton.OnMouseClick += ToDateButton_OnMouseClick;

            toolBarRenderer.AddItem(loadTradesButton = new ToolBarRendererButtonItem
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
            loadTradesButton.OnMouseClick += LoadTradesButton_OnMouseClick;

            toolBarRenderer.AddItem(this.processingTextToolbarItem = new ToolBarRendererLabelItem
            {
                Height = 16,
                HorizontalAligment = ToolBarRendererBaseItemHorizontalAligment.Left,
                ForeColor = Color.FromArgb(50, 219, 135),
                Padding = 5,
            });

            this.AlertsAllowed = true;
            this.AllowDataExport = true;
            this.CustomPluginTitle = new TablePluginTitle(this.table);

            this.table.RowsLimit = TABLE_ROW_LIMIT;
            this.table.AllowShowUnit = true;

            this.table.columns[26].AdditionalSettings = this.timeAdditionalColumnSettings;

            // Factory settings are applied only after the table limit and column settings above
            // are in place.
            this.ApplyFactorySettings();

            // The table selection is the linking source; TryGetLinkingArgument answers the account
            // and order-parameter scopes, and the symbol follows CurrentSymbol.
            this.RegisterService<LinkingPluginService>(s =>
            {
                s.AllowedScopes =
                [
                    LinkingScope.Symbol, LinkingScope.Account, LinkingScope.OrderParameters
                ];
            }).UseTableAsSource();
        }

        public override void Populate(PluginParameters args = null)
        {
            base.Populate(args);

            var resetRangeFilter = true;
            // A stored Custom range is put into the last combo item so the equality lookup below
            // can find it, and the date buttons are made to show its dates.
            if (range.RangeType == DateTimeRangeType.Custom)
            {
                rangeController.Items.Last().Value = range;
                this.UpdateCustomButtons();
            }

            // Falls back to the first item, "Today", when no item's range equals the stored one.
            var item = rangeController.Items.FirstOrDefault(it => (DateTimeRange)it.Value == range) ?? rangeController.Items.FirstOrDefault();
            // Changing the selection leaves loading to RangeController_ValueChanged, which loads
            // only for preset ranges; when the selection already matches, the table is loaded here
            // instead, so it is never loaded twice.
            if (item != rangeController.SelectedItem)
            {
                rangeController.SelectedItem = item;
                resetRangeFilter = false;
            }

            if (resetRangeFilter)
                PopulateTable();
        }

        protected override void OnLayoutUpdated()
        {
            base.OnLayoutUpdated();
            // The table is pushed down by the 30-pixel toolbar height only while the toolbar is
            // shown, so the two never overlap.
            if (table != null)
                this.table.Layout.Margin = NonClientMargin.AddTop(base.ShowToolBar ? 30 : 0);
            if (this.toolBarRenderer != null)
            {
                this.toolBarRenderer.Layout.VerticalAlignment = NativeVerticalAlignment.Top;
                this.toolBarRenderer.Layout.Margin = NonClientMargin;
                this.toolBarRenderer.Layout.Height = 30;
                this.toolBarRenderer.Padding = new NativeThickness(5d, 5d, 5d, 5d);
            }
        }

        public override void UpdateSettings()
        {
            base.UpdateSettings();
            table?.UpdateAllItems();
        }

        /// <summary>
        /// Cancels any running load, then unhooks the time-format and core events so the core stops
        /// adding rows to a disposed table.
        /// </summary>
        public override void Dispose()
        {
            if (populateTableCancelationTokenSource != null)
            {
                populateTableCancelationTokenSource.Cancel();
                populateTableCancelationTokenSource.Dispose();
            }

            if (this.timeAdditionalColumnSettings != null)
            {
                this.timeAdditionalColumnSettings.TimeFormatChanged -= this.TimeFormatChanged;
            }

            Core.Instance.OrdersHistoryAdded -= Instance_OrdersHistoryAdded;
            DataObjectFilter = null;
            base.Dispose();
        }

        /// <summary>
        /// Pushes the new format into every existing row; rows added later get it through the
        /// constructor in Instance_OrdersHistoryAdded.
        /// </summary>
        private void TimeFormatChanged()
        {
            foreach (var row in this.table.RowsArray)
            {
                if (row.item is OrderHistoryTableItem item)
                {
                    item.TimeFormat = this.timeAdditionalColumnSettings.CurrentTimeFormat;
                }
            }

            this.table?.UpdateAllItems();
        }

        /// <summary>
        /// Handles both live core events and every order that PopulateTable loads; a null filter
        /// accepts every order.
        /// </summary>
        private void Instance_OrdersHistoryAdded(OrderHistory obj)
        {
            if (this.DataObjectFilter is null || this.DataObjectFilter(obj))
                table.AddItem(new OrderHistoryTableItem(obj, this.timeAdditionalColumnSettings.CurrentTimeFormat));
        }

        private void LoadTradesButton_OnMouseClick(ToolBarRendererBaseItem obj)
        {
            // Only a reversed range is rejected; equal From and To dates are accepted.
            if (this.range.From > this.range.To)
            {
                Application.Instance.Notifications.ShowError("Incorrect dates!");
                return;
            }

            this.PopulateTable();
        }

        private void ToDateButton_OnMouseClick(ToolBarRendererBaseItem obj)
        {
            // Opens the date picker just below the button, starting from the current To date shown
            // in the selected time zone.
            var point = this.toolBarRenderer.PointToScreen(this.customToDateButton.ClientRectangle.Left, this.customToDateButton.ClientRectangle.Bottom);
            var args = new PluginParameters()
                .Add("POSITION", point)
                .Add("UPDATE_ACTION", new Action<DateTime>(dt =>
                {
                    if (dt == this.range.To)
                        return;

                    // Moves the pick to the last tick of that day before converting to UTC. For
                    // example, choosing 5 March gives 5 March 23:59:59.9999999 in the selected
                    // zone, so the whole chosen day is included.
                    dt = dt.Date.AddDays(1).AddTicks(-1);
                    dt = Core.Instance.TimeUtils.ConvertFromSelectedTimeZoneToUTC(dt);
                    this.range.SetRange(this.range.From, dt);
                    // Only the button labels change; nothing loads until Load is pressed.
                    this.UpdateCustomButtons();
                }))
                .Add("PARAMETER", Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone(this.range.To).Date);

            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin()
            {
                Name = "DatePickerPopupPlugin",
                Parameters = args
            });
        }

        private void FromDateButton_OnMouseClick(ToolBarRendererBaseItem obj)
        {
            var point = this.toolBarRenderer.PointToScreen(this.customFromDateButton.ClientRectangle.Left, this.customFromDateButton.ClientRectangle.Bottom);
            var args = new PluginParameters()
                .Add("POSITION", point)
                .Add("UPDATE_ACTION", new Action<DateTime>(dt =>
                {
                    if (dt == this.range.To)
                        return;

                    // The start of the chosen day in the selected time zone, converted to UTC.
                    dt = Core.Instance.TimeUtils.ConvertFromSelectedTimeZoneToUTC(dt.Date);
                    this.range.SetRange(dt, this.range.To);
                    this.UpdateCustomButtons();
                }))
                .Add("PARAMETER", Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone(this.range.From).Date);

            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin()
            {
                Name = "DatePickerPopupPlugin",
                Parameters = args
            });
        }

        private void UpdateCustomButtons()
        {
            // Range bounds are held in UTC, while the buttons show them as dates in the selected
            // time zone.
            customFromDateButton.Text = Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone(range.From).ToShortDateString();
            customToDateButton.Text = Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone(range.To).ToShortDateString();
            toolBarRenderer.BGisDirty();
        }

        private void RangeController_ValueChanged()
        {
            var r = (DateTimeRange)rangeController.SelectedItem.Value;
            // Custom only stores the range and shows its dates, waiting for Load; a preset range
            // loads at once.
            if (r.RangeType == DateTimeRangeType.Custom)
            {
                range = r;
                UpdateCustomButtons();
            }
            else
            {
                range = r;
                PopulateTable();
            }
            customFromDateButton.Visible = customToDateButton.Visible = loadTradesButton.Visible = r.RangeType == DateTimeRangeType.Custom;
        }

        private void PopulateTable()
        {
            if (populateTableCancelationTokenSource != null)
            {
                populateTableCancelationTokenSource.Cancel();
                populateTableCancelationTokenSource.Dispose();
            }
            populateTableCancelationTokenSource = new CancellationTokenSource();

            // From and To are read once after Update, so the background task works on fixed values
            // even if the range changes mid-load.
            range.Update();
            var from = range.From;
            var to = range.To;

            var token = this.populateTableCancelationTokenSource.Token;

            // Passing the token to StartNew means a load cancelled before it starts never runs.
            Task.Factory.StartNew(() =>
            {
                GroupedProgress gProgress = null;
                try
                {
                    // Group state is saved and drawing is suspended while the table is cleared and
                    // refilled, and both are restored after Regroup.
                    table.SaveGroupsState();
                    this.table.SuspendDrawing = true;
                    this.table.ClearAll();
                    var connections = Core.Instance.Connections.Connected;
                    // GroupedProgress holds one progress entry per connection in progressCache and
                    // reports its text to the status label.
                    gProgress = new GroupedProgress(connections, token, (e) => { this.ProcessingText = e; });

                    // One history request per connection runs in parallel. On cancellation,
                    // ForEach throws OperationCanceledException, which the outer catch logs.
                    Parallel.ForEach(connections, new ParallelOptions { CancellationToken = token }, (connection) =>
                    {
                        try
                        {
                            if (token.IsCancellationRequested)
                                return;

                            var orders = connection.GetOrdersHistory(new OrdersHistoryRequestParameters
                            {
                                From = from,
                                To = to,
                                CancellationToken = token,
                                Progress = gProgress.progressCache[connection],
                            });

                            if (token.IsCancellationRequested)
                                return;
                            foreach (var o in orders)
                            {
                                Instance_OrdersHistoryAdded(o);
                                // Checked after each order, so a cancelled load stops adding rows
                                // to a table the next load has already cleared.
                                if (token.IsCancellationRequested)
                                    return;
                            }
                        }
                        catch (Exception ex)
                        {
                            // A failing connection is logged, and the other connections still fill
                            // the table.
                            Core.Instance.Loggers.Log(ex);
                        }
                    });

                    // A cancelled load skips regrouping and leaves drawing suspended; the newer
                    // load that cancelled it regroups and re-enables drawing itself.
                    if (token.IsCancellationRequested)
                        return;
                    this.table.Regroup();
                    this.table.SuspendDrawing = false;
                    table.Resort();
                    // After the short sleep, reporting an empty string clears the status label.
                    Thread.Sleep(1);
                    ((IProgress<string>)gProgress)?.Report(string.Empty);
                }
                catch (Exception ex)
                {
                    Core.Instance.Loggers.Log(ex);
                }
                finally
                {
                    // Disposed whether the load finished, was cancelled or failed.
                    gProgress?.Dispose();
                }
            }, token);
        }

        /// <summary>
        /// Builds a new dictionary on each call. Its insertion order sets the combo order and the
        /// default "Today", and the Custom range defaults to the seven days up to the time of the
        /// call.
        /// </summary>
        private static Dictionary<string, DateTimeRange> AllowedRanges() =>
            new Dictionary<string, DateTimeRange>()
            {
                {"Today", new DateTimeRange(Period.DAY1, DateTimeRangeType.Current)},
                {"Yesterday", new DateTimeRange(Period.DAY1, Period.DAY1, DateTimeRangeType.Current)},
                {"Last 7 Days", new DateTimeRange(Period.WEEK1, DateTimeRangeType.Previous)},
                {"This Month", new DateTimeRange(Period.MONTH1, DateTimeRangeType.Current)},
                {"Last Month", new DateTimeRange(Period.MONTH1, DateTimeRangeType.Previous)},
                {"Custom", new DateTimeRange(DateTime.UtcNow.AddDays(-7), DateTime.UtcNow)}
            };

        public override ConnectionDependency GetConnectionStateDependency()
     => ConnectionDependency.TotalDependency;

        public LinkingState LinkingState => this.GetService<LinkingPluginService>().LinkingState;

        public event EventHandler<LinkingEntityEventArgs> LinkingStateChanged
        {
            add => this.GetService<LinkingPluginService>().LinkingStateChanged += value;
            remove => this.GetService<LinkingPluginService>().LinkingStateChanged -= value;
        }

        /// <summary>
        /// Returns true for the order-parameters and account scopes even when no suitable row is
        /// selected, leaving the argument null. Every other scope returns false.
        /// </summary>
        public bool TryGetLinkingArgument(LinkingScope scope, out object argument)
        {
            argument = default;

            switch (scope)
            {
                case OrderParametersLinkingScope:
                    {
                        var selectedTableItem = this.Table?.SelectedItems?.FirstOrDefault();
                        // Needs an OrderHistoryTableItem whose data object implements IOrder; the
                        // order type and the additional parameters of a
                        // PlaceOrderRequestParameters built from that order are passed on.
                        if (selectedTableItem is OrderHistoryTableItem && selectedTableItem.DataObject is IOrder selectedOrder)
                        {
                            argument = new OrderEntryLinkingArgument
                            {
                                OrderType = selectedOrder.OrderType,
                                OrderParameters = new PlaceOrderRequestParameters(selectedOrder).AdditionalParameters
                            };
                        }

                        break;
                    }

                case AccountLinkingScope:
                    {
                        var selectedTableItem = this.Table?.SelectedItems?.FirstOrDefault();
                        // Passes the account of the selected history order.
                        if (selectedTableItem is OrderHistoryTableItem && selectedTableItem.DataObject is OrderHistory historyOrder)
                        {
                            argument = historyOrder.Account;
                        }

                        break;
                    }

                default:
                    return false;
            }

            return true;
        }
    }
}
