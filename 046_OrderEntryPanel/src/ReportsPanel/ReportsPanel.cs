/*
 * A panel that fetches broker reports and shows them in a table. The user picks a connected broker
 * connection, then one of its report types, edits that type's settings and requests the report.
 * The report is fetched on a background task and loaded into the table. Populate fills the
 * connection list, a connection change fills the report list, a report change loads that report's
 * settings, and the button click builds the table's columns and rows. Initialize must run before
 * Populate or Localize, because both use controls that Initialize creates.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Exporting;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using TradingPlatform.PresentationLayer.Renderers.Table;

namespace ReportsPanel
{
    public class ReportsPanel : Plugin
    {
        #region Fields

        private SettingItemContainerViewController settingsContainer;
        /// <summary>
        /// Both message texts are built in Localize and are empty until it runs.
        /// </summary>
        private string EmptyReportMessageText;
        private string ConnectionhaveNoReportsText;
        /// <summary>
        /// Element ID of the no-reports message, which is shown or hidden through the browser's
        /// Hide action.
        /// </summary>
        private const string NO_REPORTS_ID = "noReports";
        private DropDownViewController reportSelector;
        private DropDownViewController connectionSelector;
        private ButtonViewController getReportButton;
        private Table table;

        #endregion Fields

        #region Properties

        public override Size DefaultSize =>
            new Size(this.UnitSize.Width * 3, this.UnitSize.Height * 2);

        #endregion Properties

        #region Overrides

        #region Static

        public static PluginInfo GetInfo() =>
            new PluginInfo
            {
                Name = "ReportsPanel",
                Title = "Reports".key(),
                Group = PluginGroup.Reports,
                ShortName = "Rep",
                SortIndex = 50,
                WindowParameters = new NativeWindowParameters(NativeWindowParameters.Panel)
                {
                    AllowFullScreenButton = false
                },
                AllowSettings = false,
                HelpURL = "https://help.tradingapp.example/informational-panels/reports",
                CustomProperties = new Dictionary<string, object>
                {
                    {"ALLOW_MANUAL_CREATION", true}
                }
            };

        #endregion Static

        public override bool AllowSaveTemplates => false;

        /// <summary>
        /// Setting the account also writes it into the current settings' "Account" item, if there
        /// is one. The settings list is then reassigned to the container. settingsContainer must
        /// already exist, so this needs Initialize first.
        /// </summary>
        public override Account CurrentAccount
        {
            get =>
                base.CurrentAccount;
            set
            {
                base.CurrentAccount = value;

                var settings = this.settingsContainer.Settings;
                var settingsHolder = new SettingsHolder(settings);
                if (settingsHolder.TryGetValue("Account", out var currentAccountSetting))
                    currentAccountSetting.Value = value;

                this.settingsContainer.Settings = settings;
            }
        }

        public override void Initialize()
        {
            base.Initialize();

            this.settingsContainer = new SettingItemContainerViewController(this.Window.Browser, "settings_container");

            this.table = new Table(this.Window)
            {
                Autosize = false
            };
            this.table.ContextMenuReady += this.ShowContextMenu;
            this.table.TableFilterMenuReady += this.ShowFilterMenu;
            // Enables the export that GetExportData serves from this table.
            this.AllowDataExport = true;

            this.reportSelector = new DropDownViewController(this.Window.Browser, "report_selector", order: 0);
            this.reportSelector.Initialize();
            this.reportSelector.ValueChanged += this.OnReportChanged;

            this.connectionSelector = new DropDownViewController(this.Window.Browser, "connection_selector", order: 1);
            this.connectionSelector.Initialize();
            this.connectionSelector.ValueChanged += this.ConnectionSelector_ValueChanged;

            this.getReportButton = new ButtonViewController(this.Window.Browser, "get_report");
            this.getReportButton.Initialize();
            this.getReportButton.Click += this.OnGetReportButtonClick;

            // The table starts hidden and is shown only after a report with at least one row
            // arrives.
            this.table.Visible = false;
        }

        protected override void OnLayoutUpdated()
        {
            base.OnLayoutUpdated();

            if (this.table != null)
            {
                var margin = this.NonClientMargin;
                // Keeps the non-client margin on the top, right and bottom, and adds a fixed 165
                // to the left.
                this.table.Layout.Margin = new NativeThickness(margin.Left + 165, margin.Top, margin.Right, margin.Bottom);
            }
        }

        /// <summary>
        /// Returns early when nothing is selected. Otherwise it looks up the connection by the
        /// selected item's value and resets the report list. If the connection has report types,
        /// they are listed sorted by name and the report controls are shown. If it has none, the
        /// controls are hidden and the no-reports message is displayed.
        /// </summary>
        private void ConnectionSelector_ValueChanged(ViewController viewController)
        {
            var selectedConnectionName = this.connectionSelector.SelectedItem?.Value.ToString();

            if (string.IsNullOrEmpty(selectedConnectionName))
                return;

            var connection = Core.Instance.Connections[selectedConnectionName];

            this.reportSelector.Populate();

            var reportTypes = connection.BusinessObjects.ReportTypes;
            if (reportTypes.Any())
            {
                SetControlsVisibility(true);

                var items = reportTypes.Select(report => new ComboItem(report.Name, report)).ToList();
                this.reportSelector.Label = loc._("Report");
                // The list shown is sorted by title, but the selection below is items[0]: the
                // first report type in provider order, not necessarily the first one shown.
                this.reportSelector.Items = items.OrderBy(i => i.Title).ToList();
                if (items.Count > 0)
                    this.reportSelector.SelectedItem = items[0];

                this.Window.Browser.UpdateHtml(NO_REPORTS_ID, HtmlAction.Hide, "true");
            }
            else
            {
                SetControlsVisibility(false);

                UpdateMessageText(this.ConnectionhaveNoReportsText);
                this.Window.Browser.UpdateHtml(NO_REPORTS_ID, HtmlAction.Hide, "false");
            }
        }

        /// <summary>
        /// Ignores selections that carry no ReportType. Otherwise it shows the type's name as the
        /// tooltip, loads its settings with the Account item filled for the selected connection,
        /// and enables the button.
        /// </summary>
        private void OnReportChanged(ViewController viewController)
        {
            if (!(this.reportSelector.SelectedItem.Value is ReportType selectedReportType))
                return;

            this.reportSelector.Tooltip = selectedReportType.Name;
            this.settingsContainer.Settings = InitializeSettingItems(selectedReportType.Settings);

            this.getReportButton.Enabled = true;
        }

        /// <summary>
        /// async void event handler. Exceptions from GetReport are logged here and not rethrown.
        /// The finally block re-enables the controls whether the call succeeded or failed. A failed
        /// or null result leaves the table cleared and returns before the columns are rebuilt.
        /// </summary>
        private async void OnGetReportButtonClick(object sender, EventArgs eventArgs)
        {
            var reportType = this.reportSelector?.SelectedItem.Value as ReportType;
            if (reportType == null)
                return;

            // The edited settings are written back into the report type, because the request
            // carries only the type.
            reportType.Settings = this.settingsContainer.Settings;

            Report report = null;

            try
            {
                this.table.ClearAll();
                SetControlsEnability(false);

                Report task() => Core.Instance.GetReport(new ReportRequestParameters { ReportType = reportType });
                // GetReport runs through Task.Factory.StartNew, and the rest of the method
                // continues after it returns.
                report = await Task.Factory.StartNew(task);
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex.GetFullMessageRecursive());
            }
            finally
            {
                SetControlsEnability(true);
            }

            if (report == null)
                return;

            // Each report column becomes a table column with a mapped comparing type. The list
            // keeps the order of report.Columns, which the colouring loop below relies on when it
            // indexes both lists by i.
            var columns = report.Columns.Select(col =>
            {
                var rType = ComparingTypeToQuickTableComparingType(col.ValueType);
                return new TableColumnDefinition(col.Header, rType);
            }).ToList();

            // Constructing a ReportItem from the column list replaces the static columns shared by
            // all rows, so this must happen before any row items are added.
            this.table.Initialize(new ReportItem(columns), null);
            this.table.SortIndex = -1;

            // Copies each report column's colouring mode and its up and down colours onto the
            // table column at the same index.
            for (int i = 0; i < this.table.columns.Count; i++)
            {
                this.table.columns[i].ColouringMode = report.Columns[i].ColoringModes;
                this.table.columns[i].ValueUpForeColor = report.Columns[i].UpForeColor;
                this.table.columns[i].valueDownForeColor = report.Columns[i].DownForeColor;
            }

            foreach (var row in report.Rows)
                this.table.AddItem(new ReportItem(row));

            // An empty report keeps the table hidden and shows the empty-data message. Otherwise
            // the columns are auto-sized and the table is shown.
            if (report.Rows.Count == 0)
            {
                UpdateMessageText(this.EmptyReportMessageText);
                this.table.Visible = false;
            }
            else
            {
                this.table.AutoWidth();
                this.table.Visible = true;
            }
        }

        /// <summary>
        /// Lists only connected broker connections, using each connection's Id as the item value.
        /// The selection is cleared before the first item is selected, and the selector is disabled
        /// when there is only one choice. Report controls are shown only when the first connection
        /// has at least one report type.
        /// </summary>
        public override void Populate(PluginParameters args = null)
        {
            base.Populate(args);

            Localize();

            var connections = Core.Instance.Connections.All.Where(i =>
                i.State == ConnectionState.Connected &&
                i.Type == ConnectionType.Broker);

            var items = connections.Select(i => new ComboItem(i.Name, i.Id)).ToList();

            this.connectionSelector.Populate();
            this.connectionSelector.Items = items;
            this.connectionSelector.SelectedItem = null;

            if (items.Any())
            {
                this.connectionSelector.SelectedItem = items.First();
                this.connectionSelector.Enabled = items.Count > 1;

                var selectedConnectionName = items.First().Title;
                var reportTypes = GetReportTypes(selectedConnectionName);
                if (reportTypes.Count > 0)
                    SetControlsVisibility(true);
                else
                    SetControlsVisibility(false);
            }
            else
                SetControlsVisibility(false);
        }

        /// <summary>
        /// Builds both message texts by passing an HTML line break into the localized format
        /// strings, then relabels the connection selector.
        /// </summary>
        public override void Localize()
        {
            base.Localize();
            this.EmptyReportMessageText = string.Format("Sorry, there is no available data for this request.{0}\r\nTry to use another parameters of report.".key(), "<br>");
            this.ConnectionhaveNoReportsText = string.Format("This connection has no {0} reporting functionality".key(), "<br>");
            this.connectionSelector.Label = loc._("Connection");
        }

        /// <summary>
        /// On each timer tick the table refreshes its displayed rows; the null check covers ticks
        /// before Initialize has created the table.
        /// </summary>
        public override void OnAsyncTimer()
        {
            base.OnAsyncTimer();
            this.table?.UpdateDisplayedRows();
        }

        public override void Dispose()
        {
            this.settingsContainer.Dispose();
            this.reportSelector.Dispose();
            this.connectionSelector.Dispose();
            this.getReportButton.Dispose();
            this.table.Dispose();
            base.Dispose();
        }

        protected override void ShowContextMenu(NativeContextMenu contextMenu)
        {
            if (this.LayoutItem != null)
                this.LayoutItem.Visible = false;
            base.ShowContextMenu(contextMenu);
        }

        /// <summary>
        /// Copies the application's AbbreviateVolumes setting into the static ReportItem flag, then
        /// refreshes every item so volume cells are reformatted with it.
        /// </summary>
        public override void UpdateSettings()
        {
            base.UpdateSettings();
            ReportItem.AbbreviateVolumes = (bool)Application.Instance.Settings.GetSettingValue("AbbreviateVolumes");
            this.table.UpdateAllItems(true);
        }

        public override void OnKeyDown(NativeKeyEventArgs ev)
        {
            this.table?.ProcessKeyDown(ev);
            base.OnKeyDown(ev);
        }

        #endregion Overrides

        #region Methods

        /// <summary>
        /// Disables the settings, the button and the report selector while a request runs; the
        /// connection selector stays as it is.
        /// </summary>
        private void SetControlsEnability(bool isEnable)
        {
            this.settingsContainer.Enabled = isEnable;
            this.getReportButton.Enabled = isEnable;
            this.reportSelector.Enabled = isEnable;
        }

        /// <summary>
        /// Shows or hides the three report controls together and passes the same flag to the Hide
        /// action of both separator elements.
        /// </summary>
        private void SetControlsVisibility(bool isVisible)
        {
            this.settingsContainer.Visible = isVisible;
            this.getReportButton.Visible = isVisible;
            this.reportSelector.Visible = isVisible;

            this.Window.Browser.UpdateHtml("separator1", HtmlAction.Hide, isVisible.ToString());
            this.Window.Browser.UpdateHtml("separator2", HtmlAction.Hide, isVisible.ToString());
        }

        /// <summary>
        /// First throws if no connection has this name. Populate passes the title of an item it
        /// built from the connection list.
        /// </summary>
        private List<ReportType> GetReportTypes(string ConnectionName)
        {
            var connection = Core.Instance.Connections.All.First(i => i.Name == ConnectionName);
            var reportTypes = connection.BusinessObjects.ReportTypes;

            return reportTypes.ToList();
        }

        /// <summary>
        /// Maps the business comparing type to the table's comparing type. Any value not listed
        /// falls back to string comparison.
        /// </summary>
        private TableComparingType ComparingTypeToQuickTableComparingType(ComparingType type)
        {
            switch (type)
            {
                case ComparingType.StringType:
                    return TableComparingType.StringType;
                case ComparingType.Numeric:
                    return TableComparingType.Numeric;
                case ComparingType.Time:
                    return TableComparingType.Time;
                case ComparingType.Date:
                    return TableComparingType.Date;
                case ComparingType.Datetime:
                    return TableComparingType.Datetime;
                default:
                    return TableComparingType.StringType;
            }
        }

        private void UpdateMessageText(string messageKey)
        {
            this.Window.Browser.UpdateHtml("message_text", HtmlAction.HtmlText, messageKey);
        }

        /// <summary>
        /// Changes and returns the same list. The Account item, if present, is set to the first
        /// account whose connection ID equals the selected connection item's value, or to null if
        /// none matches.
        /// </summary>
        private IList<SettingItem> InitializeSettingItems(IList<SettingItem> settings)
        {
            var holder = new SettingsHolder(settings);
            if (holder.TryGetValue("Account", out var setting))
            {
                var selectedConnectionId = this.connectionSelector.SelectedItem.Value.ToString();

                setting.Value = Core.Instance.Accounts.FirstOrDefault(c => c.ConnectionId == selectedConnectionId);
            }

            return settings;
        }

        #region Overrides

        public override ConnectionDependency GetConnectionStateDependency() =>
            ConnectionDependency.TotalDependency;

        /// <summary>
        /// Returns the table's export data, or null when the table was never created.
        /// </summary>
        protected override ExporterData GetExportData() =>
            this.table?.GetExpoprterData();

        #endregion Overrides

        #endregion Methods
    }
}
