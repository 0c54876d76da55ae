/*
 * Drives the panel for one selected connection in an HTML-bound view: child button, link and label
 * controllers are bound to element ids, and the panel switches among login, connecting, connected
 * and error forms as the connection's state changes. Setting ConnectionInfo looks up the live
 * Connection in Core and repaints. Core connection events then keep that cached instance and the
 * visible form in step. Connect creates a connection, may show a vendor issue fetched over HTTP,
 * then connects on a background task. Cancel and Disconnect set a flag so that the next Offline
 * state removes the connection. OnInitialize must run before OnPopulate, Localize or Dispose,
 * because they use the child controllers it creates.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Threading.Tasks;
using System.Web;
using System.Xml.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.LocalOrders;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using Application = TradingPlatform.PresentationLayer.Plugins.Application;
using MessageBoxParameters = TradingPlatform.PresentationLayer.Plugins.MessageBoxParameters;
using ViewController = TradingPlatform.PresentationLayer.Plugins.ViewControllers.ViewController;

namespace ConnectionScreenPlugin.ViewControllers
{
    /// <summary>
    /// Also implements ICustomizable, so the settings screen can read and write the connection's
    /// additional parameters through the Settings property.
    /// </summary>
    class SelectedConnectionViewController : ViewController, ICustomizable
    {
        #region Constants

        private const string ID_CONNECTION_LOGO = "logo_image";
        private const string ID_VENDOR_DESCRIPTION = "vendor_description";
        private const string ID_ERROR_TEXT = "error_text";

        private const string ID_FORM_LOGIN = "form_login";
        private const string ID_FORM_CONNECTING = "form_connecting";
        private const string ID_FORM_ERROR = "form_error";
        private const string ID_FORM_CONNECTED = "form_connected";
        private const string ID_BUTTON_CONNECT = "connect";
        /// <summary>Where a vendor's known issue is read ({0}: vendor name); settable so a run can point it elsewhere.</summary>
        public static string IssuesUrl = "https://updates.vendor.example/misc/{0}/issues.xml";

        #endregion

        #region Private fields

        /// <summary>
        /// connectionInfo describes the selected entry, while connection is the live instance found
        /// in Core.Connections. The connection is swapped by ConnectionAdded, cleared by
        /// ConnectionRemoved and may be null at any time.
        /// </summary>
        private ConnectionInfo connectionInfo;
        private Connection connection;

        /// <summary>
        /// Serialises TryRemoveConnection, which can be reached from the Back button and from
        /// state-change events.
        /// </summary>
        private readonly object connectionLocker;

        private SettingItemContainerViewController connectionSettingsController;

        private ButtonViewController buttonConnect;
        private ButtonViewController buttonCancel;
        private ButtonViewController buttonBack;
        private ButtonViewController buttonDisconnect;
        private LinkViewController linkSettings;
        private LinkViewController linkCustom1;
        private LinkViewController linkCustom2;
        private LabelViewController labelPingValue;
        private LabelViewController roundTripValue;
        private LabelViewController labelQueueDepthValue;
        private LabelViewController labelUptimeValue;
        private LabelViewController labelTotalSubscriptionsCountValue;

        /// <summary>
        /// Set by DisconnectAsync and consumed in PopulateConnectionInfoState. When a state-change
        /// event reports NewState Offline, the connection is removed and the flag is cleared.
        /// </summary>
        private bool removeConnectionOnDisconnect;

        #endregion

        #region Properties

        public ConnectionInfo ConnectionInfo
        {
            get { return connectionInfo; }
            // Every assignment repaints, even when the same value is assigned again; null leaves
            // the panel with no settings and no vendor description.
            set
            {
                connectionInfo = value;
                PopulateConnectionInfo();
            }
        }

        #endregion

        #region Events

        public event Action<SelectedConnectionViewController> OnConnectClick;
        public event Action<SelectedConnectionViewController> OnDisconnectClick;

        #endregion

        public SelectedConnectionViewController(IHtmlBindable bindedObject) : base(bindedObject, string.Empty)
        {
            // Created here rather than in OnInitialize because the field is readonly and must
            // exist before any handler can lock on it.
            this.connectionLocker = new object();
        }

        #region Overrides
        /// <summary>
        /// Builds every child controller and subscribes to Core's connection events; Dispose undoes
        /// both in matching pairs.
        /// </summary>
        protected override void OnInitialize()
        {
            base.OnInitialize();
            this.connectionSettingsController = new SettingItemContainerViewController(this.BindedObject, "settings_container");
            this.connectionSettingsController.Initialize();

            this.buttonConnect = new ButtonViewController(this.BindedObject, ID_BUTTON_CONNECT);
            this.buttonConnect.Initialize();
            this.buttonConnect.Click += ButtonConnect_Click;

            this.buttonCancel = new ButtonViewController(this.BindedObject, "cancel");
            this.buttonCancel.Initialize();
            this.buttonCancel.Click += ButtonCancel_Click;

            this.buttonBack = new ButtonViewController(this.BindedObject, "back");
            this.buttonBack.Initialize();
            this.buttonBack.Click += ButtonBack_Click;

            this.buttonDisconnect = new ButtonViewController(this.BindedObject, "disconnect");
            this.buttonDisconnect.Initialize();
            this.buttonDisconnect.Click += ButtonDisconnect_Click;

            this.linkSettings = new LinkViewController(this.BindedObject, "link_settings");
            this.linkSettings.Initialize();
            this.linkSettings.Click += LinkSettings_Click;

            this.linkCustom1 = new LinkViewController(this.BindedObject, "link_custom1");
            this.linkCustom1.Initialize();
            this.linkCustom1.Click += LinkCustom_Click;

            this.linkCustom2 = new LinkViewController(this.BindedObject, "link_custom2");
            this.linkCustom2.Initialize();
            this.linkCustom2.Click += LinkCustom_Click;

            this.labelPingValue = new LabelViewController(this.BindedObject, "ping");
            this.labelPingValue.Initialize();

            this.roundTripValue = new LabelViewController(this.BindedObject, "roundTrip");
            this.roundTripValue.Initialize();

            this.labelQueueDepthValue = new LabelViewController(this.BindedObject, "queue_depth");
            this.labelQueueDepthValue.Initialize();

            this.labelUptimeValue = new LabelViewController(this.BindedObject, "uptime");
            this.labelUptimeValue.Initialize();

            this.labelTotalSubscriptionsCountValue = new LabelViewController(this.BindedObject, "total_subscriptions_count");
            this.labelTotalSubscriptionsCountValue.Initialize();

            // These events fire for every connection in Core, so each handler filters by
            // ConnectionId or by the cached instance.
            Core.Instance.Connections.ConnectionStateChanged += Connections_ConnectionStateChanged;
            Core.Instance.Connections.ConnectionConnectingProgressChanged += Connections_ConnectionConnectingProgressChanged;
            Core.Instance.Connections.ConnectionAdded += Connections_ConnectionAdded;
            Core.Instance.Connections.ConnectionRemoved += Connections_ConnectionRemoved;
            Core.Instance.Connections.PingUpdated += Connections_PingUpdated;
        }

        protected override void OnPopulate()
        {
            base.OnPopulate();

            // Resets the selection through the property setter, clearing settings and vendor
            // description before the children populate.
            ConnectionInfo = null;

            this.connectionSettingsController.Populate();
            this.buttonConnect.Populate();
            this.buttonCancel.Populate();
            this.buttonBack.Populate();
            this.linkSettings.Populate();
            this.linkCustom1.Populate();
            this.linkCustom2.Populate();
            this.labelPingValue.Populate();
            this.roundTripValue.Populate();
            this.labelQueueDepthValue.Populate();
            this.labelUptimeValue.Populate();
            this.labelTotalSubscriptionsCountValue.Populate();
        }

        public void Localize()
        {
            this.buttonConnect.Text = loc._("Connect");
            this.buttonBack.Text = loc._("Back");
            this.buttonCancel.Text = loc._("Cancel");
            this.linkSettings.Text = loc._("Connection settings");
            this.buttonDisconnect.Text = loc._("Disconnect");
            // Labels without their own controller are localised by writing straight into the bound
            // HTML by element id.
            this.BindedObject.UpdateHtml("status_connected:label", HtmlAction.InnerHtml, loc._("Connected"));
            this.BindedObject.UpdateHtml("status:label", HtmlAction.InnerHtml, loc._("Status") + ":");
            this.BindedObject.UpdateHtml("ping:label", HtmlAction.InnerHtml, loc._("Ping") + ":");
            this.BindedObject.UpdateHtml("total_subscriptions_count:label", HtmlAction.InnerHtml, loc._("Total subscriptions count") + ":");
            this.BindedObject.UpdateHtml("status_connecting:label", HtmlAction.InnerHtml, loc._("Connecting..."));
        }

        public override void Dispose()
        {
            // Unsubscribes from the global Core events first so no handler runs against child
            // controllers that are about to be disposed.
            Core.Instance.Connections.ConnectionStateChanged -= Connections_ConnectionStateChanged;
            Core.Instance.Connections.ConnectionConnectingProgressChanged -= Connections_ConnectionConnectingProgressChanged;
            Core.Instance.Connections.ConnectionAdded -= Connections_ConnectionAdded;
            Core.Instance.Connections.ConnectionRemoved -= Connections_ConnectionRemoved;
            Core.Instance.Connections.PingUpdated -= Connections_PingUpdated;
            connection = null;

            this.connectionSettingsController.Dispose();
            this.buttonConnect.Click -= ButtonConnect_Click;
            this.buttonConnect.Dispose();

            this.buttonCancel.Click -= ButtonCancel_Click;
            this.buttonCancel.Dispose();

            this.buttonBack.Click -= ButtonBack_Click;
            this.buttonBack.Dispose();

            this.buttonDisconnect.Click -= ButtonDisconnect_Click;
            this.buttonDisconnect.Dispose();

            this.linkSettings.Click -= LinkSettings_Click;
            this.linkSettings.Dispose();

            this.linkCustom1.Click -= LinkCustom_Click;
            this.linkCustom1.Dispose();

            this.linkCustom2.Click -= LinkCustom_Click;
            this.linkCustom2.Dispose();

            this.labelPingValue.Dispose();

            this.roundTripValue.Dispose();

            this.labelQueueDepthValue.Dispose();

            this.labelUptimeValue.Dispose();

            base.Dispose();
        }
        #endregion

        #region Private methods

        private void PopulateConnectionInfo()
        {
            // Clears the settings list and vendor description before the null check, so a null
            // ConnectionInfo leaves an empty panel.
            this.connectionSettingsController.Settings = null;
            this.SetVendorDescription(null);

            if (ConnectionInfo == null)
                return;

            // Whatever Core returns for the id is cached; later code treats this field as possibly
            // null.
            connection = Core.Instance.Connections[ConnectionInfo.ConnectionId];

            string connectionLogo = this.ConnectionInfo.ConnectionLogoURL;

            if (string.IsNullOrWhiteSpace(connectionLogo))
            {
                // Without a logo URL a default custom logo is used; backslashes are turned into
                // forward slashes so the path is usable inside CSS url().
                this.BindedObject.UpdateHtml(ID_CONNECTION_LOGO, HtmlAction.Style, $"-webkit-mask-image: url(\\'{HttpUtility.HtmlEncode("images/Connection_logos/custom.svg").Replace(@"\", "/")}\\');");
            }
            else
            {
                this.BindedObject.UpdateHtml(ID_CONNECTION_LOGO, HtmlAction.Style, $"-webkit-mask-image: url(\\'{HttpUtility.HtmlEncode(connectionLogo).Replace(@"\", "/")}\\');");
            }

            this.BindedObject.UpdateHtml("copyrights", HtmlAction.InnerHtml, this.ConnectionInfo.Copyrights);

            // The "is true" pattern hides ping only when the setting is a boxed true; null or any
            // other value leaves ping and round trip visible.
            if (Application.Instance.Settings.GetSettingValue("HidePing") is true)
            {
                this.BindedObject.UpdateHtml("ping:label", HtmlAction.Visible, "false");
                this.labelPingValue.Visible = false;
                this.BindedObject.UpdateHtml("roundTrip:label", HtmlAction.Visible, "false");
                this.roundTripValue.Visible = false;
            }
            else
            {
                this.BindedObject.UpdateHtml("ping:label", HtmlAction.Visible, "true");
                this.labelPingValue.Visible = true;
                this.BindedObject.UpdateHtml("roundTrip:label", HtmlAction.Visible, "true");
                this.roundTripValue.Visible = true;
            }

            // Only the first two links are used and any further links are ignored. Their
            // visibility is decided later in SetFormVisibility.
            if (this.connectionInfo.Links != null)
            {
                if (this.connectionInfo.Links.Count > 0)
                {
                    this.linkCustom1.Text = this.connectionInfo.Links[0].Text;
                    this.linkCustom1.Tag = this.connectionInfo.Links[0].URL;
                }

                if (this.connectionInfo.Links.Count > 1)
                {
                    this.linkCustom2.Text = this.connectionInfo.Links[1].Text;
                    this.linkCustom2.Tag = this.connectionInfo.Links[1].URL;
                }
            }

            this.PopulateConnectionInfoState();
        }

        /// <summary>
        /// e is null when called for a plain repaint and carries the transition when called from
        /// Connections_ConnectionStateChanged.
        /// </summary>
        private void PopulateConnectionInfoState(ConnectionStateChangedEventArgs e = null)
        {
            if (ConnectionInfo == null)
                return;

            ConnectionState currentState = ConnectionInfo.ConnectionState;

            // A stored Error without an event is treated as Offline. An error can still appear
            // through the default branch if LastConnectionResult holds one.
            if (currentState == ConnectionState.Error && e == null)
            {
                currentState = ConnectionState.Offline;
            }

            switch (currentState)
            {
                case ConnectionState.Connecting:

                    string connectingProgress = connection?.ConnectingProgress;
                    if (string.IsNullOrEmpty(connectingProgress))
                        connectingProgress = loc._("Connecting...");

                    this.BindedObject.UpdateHtml("status_connecting:label", HtmlAction.InnerHtml, connectingProgress);
                    this.buttonCancel.Visible = true;
                    this.SetFormVisibility(ID_FORM_LOGIN, false);
                    this.SetFormVisibility(ID_FORM_CONNECTED, false);
                    this.SetFormVisibility(ID_FORM_CONNECTING, true);
                    this.SetFormVisibility(ID_FORM_ERROR, false);
                    break;
                case ConnectionState.Disconnecting:
                    this.BindedObject.UpdateHtml("status_connecting:label", HtmlAction.InnerHtml, loc._("Disconnecting..."));
                    this.buttonCancel.Visible = false;
                    this.SetFormVisibility(ID_FORM_LOGIN, false);
                    this.SetFormVisibility(ID_FORM_CONNECTED, false);
                    this.SetFormVisibility(ID_FORM_CONNECTING, true);
                    this.SetFormVisibility(ID_FORM_ERROR, false);
                    break;
                case ConnectionState.Connected:
                    this.SetFormVisibility(ID_FORM_LOGIN, false);
                    this.SetFormVisibility(ID_FORM_CONNECTED, true);
                    this.SetFormVisibility(ID_FORM_CONNECTING, false);
                    this.SetFormVisibility(ID_FORM_ERROR, false);
                    this.PopulatePing();
                    break;
                case ConnectionState.Error:
                    // The event's result wins over the connection's last result; a missing message
                    // passes null through to SetErrorText.
                    this.ShowErrorForm((e?.LastConnectionResult ?? connection?.LastConnectionResult)?.Message);
                    break;
                default:

                    // A transition out of Error keeps whatever form is on screen, so the error
                    // stays visible until the user acts.
                    if (e?.PreviousState == ConnectionState.Error)
                        break;

                    if (connection?.LastConnectionResult?.State == ConnectionState.Error)
                    {
                        this.ShowErrorForm(connection.LastConnectionResult.Message);
                        break;
                    }

                    // Removal happens only on an event-driven transition to Offline after Cancel
                    // or Disconnect, never on a plain repaint with e null.
                    if (this.removeConnectionOnDisconnect && e?.NewState == ConnectionState.Offline)
                    {
                        this.TryRemoveConnection();
                        this.removeConnectionOnDisconnect = false;
                    }

                    this.SetFormVisibility(ID_FORM_LOGIN, true);
                    this.SetFormVisibility(ID_FORM_CONNECTED, false);
                    this.SetFormVisibility(ID_FORM_CONNECTING, false);
                    this.SetFormVisibility(ID_FORM_ERROR, false);

                    // Vendor settings under ConnectionGroup are shown when present as a list.
                    // Otherwise the localised vendor description takes their place.
                    IList<SettingItem> items = this.ConnectionInfo.VendorSettings.GetItemByPath("ConnectionGroup")?.Value as IList<SettingItem>;
                    if (items != null)
                    {
                        this.connectionSettingsController.Settings = items;
                    }
                    else
                    {
                        this.SetVendorDescription(loc._(this.ConnectionInfo.VendorInfo.MetaData.VendorDescription));
                    }

                    break;
            }
        }

        private void PopulatePing()
        {
            // The cast truncates: 12.7 ms shows as "12 ms", and a null time shows as "N/A".
            string FormatTime(TimeSpan? time)
            {
                if (time == null)
                    return "N/A";

                return $"{(int)time.Value.TotalMilliseconds} {loc._("ms")}";
            }

            // PingUpdated is global and carries no connection, so this guard skips updates unless
            // the cached connection is connected.
            if (connection == null || connection.State != ConnectionState.Connected)
                return;

            labelPingValue.Text = FormatTime(connection?.PingTime);
            roundTripValue.Text = FormatTime(connection?.RoundTripTime);
            // If DefaultThreadCurrentUICulture is null, int.ToString falls back to the current
            // culture.
            labelQueueDepthValue.Text = (connection?.MessagesQueueDepth ?? 0).ToString(CultureInfo.DefaultThreadCurrentUICulture);
            labelUptimeValue.Text = connection?.Uptime.ToReadableLong() ?? string.Empty;
            labelTotalSubscriptionsCountValue.Text = (connection?.TotalSubscriptionsCount ?? 0).ToString(CultureInfo.DefaultThreadCurrentUICulture);
        }

        /// <summary>
        /// Rebinds to a new instance with the selected id, such as one created by CreateConnection,
        /// so later state and ping reads use it.
        /// </summary>
        private void Connections_ConnectionAdded(Connection connection)
        {
            if (ConnectionInfo == null)
                return;

            // set new connection instance
            if (ConnectionInfo.ConnectionId == connection.Id)
                this.connection = connection;
        }

        /// <summary>
        /// Matches by reference, not by id, so only the exact cached instance is cleared.
        /// </summary>
        private void Connections_ConnectionRemoved(Connection connection)
        {
            if (this.connection == null)
                return;

            // reset new connection instance
            if (this.connection == connection)
                this.connection = null;
        }

        private void Connections_PingUpdated()
        {
            PopulatePing();
        }

        private void ButtonConnect_Click(object sender, EventArgs e)
        {
            if (ConnectionInfo == null)
                return;

            // Replaces the cached connection with the newly created one before the issue check and
            // Connect use it.
            connection = Core.Instance.Connections.CreateConnection(connectionInfo);

            // Show vendor issue if one exists
            try
            {
                if (this.connection != null)
                {
                    using (var client = new HttpClient())
                    {
                        // The vendor name is placed into IssuesUrl. The call waits on Result, so
                        // any message box is raised before the connect task starts.
                        using (var response = client.GetAsync(string.Format(IssuesUrl, connection.VendorName)).Result)
                        {
                            if (response != null && response.StatusCode == HttpStatusCode.OK)
                            {
                                using (var contentStream = response.Content.ReadAsStream())
                                {
                                    // Reads the root's "text" child element; if it is absent, no
                                    // message box is shown.
                                    string connectionIssue = XElement.Load(contentStream).Element("text")?.Value;

                                    if (connectionIssue != null)
                                    {
                                        Application.Instance.Notifications.ShowMessageBox(new MessageBoxParameters
                                        {
                                            Buttons = MessageBoxButton.OK,
                                            IconType = MessageBoxIconType.Warning,
                                            Message = connectionIssue
                                        }, "connectionIssue");
                                    }
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Any failure during the issue check is only logged, and connecting still
                // proceeds.
                Core.Instance.Loggers.Log(ex);
            }

            // Connect runs on the thread pool and its result is discarded. Progress and outcome
            // reach the panel through Core's state and progress events.
            Task.Factory.StartNew(() =>
            {
                return connection.Connect();
            });

            this.OnConnectClick?.InvokeSafely(this);
        }

        private void ButtonCancel_Click(object sender, EventArgs e)
        {
            this.DisconnectAsync();
        }

        private void ButtonBack_Click(object sender, EventArgs e)
        {
            // Removes the connection and redraws from the stored ConnectionInfo state, which
            // returns the panel to the login form or shows a stored error.
            this.TryRemoveConnection();
            this.PopulateConnectionInfoState();
        }

        private void ButtonDisconnect_Click(object sender, EventArgs e)
        {
            Core.Instance.Loggers.Log("Disconnect button clicked for " + connection.Name + " connection.");

            this.DisconnectAsync();
            this.OnDisconnectClick?.InvokeSafely(this);
        }

        private void LinkRecover_Click(object sender, EventArgs e)
        {
        }

        private void LinkSettings_Click(object sender, EventArgs e)
        {
            // Passes this controller as ICUSTOMIZABLE, so the settings screen works with the
            // Settings property below.
            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
            {
                Name = "SettingsScreenPlugin",
                Marker = "Connection additional settings",
                Parameters = new PluginParameters("ICUSTOMIZABLE", this)
                    .Add("TITLE", this.ConnectionInfo.Name + " settings")
                    .Add("PARAMETER", "View"),

            });
        }
        private void LinkCustom_Click(object sender, EventArgs e)
        {
            // Tag holds the link URL assigned in PopulateConnectionInfo; a link without a string
            // Tag does nothing.
            if (sender is LinkViewController link)
            {
                if (link.Tag is string url)
                {
                    Application.Instance.Environment.OpenInExternalBrowser(url);
                }
            }
        }

        private void Connections_ConnectionStateChanged(object sender, ConnectionStateChangedEventArgs e)
        {
            if (this.ConnectionInfo == null)
                return;

            if (!(sender is Connection updatedConnection))
                return;

            if (updatedConnection.Id != ConnectionInfo.ConnectionId)
                return;

            this.PopulateConnectionInfoState(e);
        }

        private void Connections_ConnectionConnectingProgressChanged(object sender, ConnectionConnectingProgressChangedEventArgs e)
        {
            if (this.ConnectionInfo == null)
                return;

            if (!(sender is Connection updatedConnection))
                return;

            if (updatedConnection.Id != ConnectionInfo.ConnectionId)
                return;

            // A progress of 0 or less shows plain "Connecting...", while 40 shows "Connecting...
            // 40%".
            this.BindedObject.UpdateHtml("status_connecting:label", HtmlAction.InnerHtml, e.Progress <= 0 ? loc._("Connecting...") : $"{loc._("Connecting...")} {e.Progress}%"); // the core reports progress in percent
        }
        #endregion

        #region ICustomizable Members

        public IList<SettingItem> Settings
        {
            get
            {
                // A fresh list is returned on every read, so adding or removing entries in it does
                // not change ConnectionInfo.Settings.
                var list = new List<SettingItem>();

                if (ConnectionInfo == null)
                    return list;

                // With no AdditionalParametersGroup list, the result is empty, which also hides
                // the settings link in SetFormVisibility.
                if (!(this.ConnectionInfo.Settings.GetItemByPath("AdditionalParametersGroup")?.Value is IList<SettingItem> itemsProperty))
                    return list;

                list.AddRange(itemsProperty);

                // make connection settings uneditable while connection process
                if (this.ConnectionInfo.ConnectionState != ConnectionState.Offline)
                {
                    // Every returned item is disabled whenever the state is anything other than
                    // Offline, including Connecting, Connected and Error.
                    list.ForEach(s => s.Enabled = false);
                }

                return list;
            }
            set
            {
                if (ConnectionInfo == null)
                    return;

                // The whole list the settings screen hands back is stored on ConnectionInfo.
                this.ConnectionInfo.Settings = value;
            }
        }

        /// <summary>
        /// Left empty, so the settings screen receives no visual grouping from this controller.
        /// </summary>
        public void ProcessSettingsVisualGroups(IList<SettingItem> settings)
        {
        }
        #endregion

        public void PerformConnectClick()
        {
            // Clicks the "connect:button" element through JavaScript in the page rather than
            // calling ButtonConnect_Click directly.
            this.BindedObject.UpdateHtml(string.Empty, HtmlAction.Javascript, @"document.getElementById('" + ID_BUTTON_CONNECT + @":button').click();");
        }

        private void SetVendorDescription(string description)
        {
            // hide vendor description field if there is no description
            if (string.IsNullOrEmpty(description))
            {
                // An empty or null description adds the "none" class and a non-empty one removes
                // it. The text itself is written in both cases.
                this.BindedObject.UpdateHtml(ID_VENDOR_DESCRIPTION, HtmlAction.AddClass, "none");
            }
            else
            {
                this.BindedObject.UpdateHtml(ID_VENDOR_DESCRIPTION, HtmlAction.RemoveClass, "none");
            }
            this.BindedObject.UpdateHtml(ID_VENDOR_DESCRIPTION, HtmlAction.InnerHtml, description);
        }

        private void SetFormVisibility(string formId, bool visible)
        {
            // An empty display value clears the inline style, and "none" hides the form.
            string visibleValue;
            if (visible)
            {
                visibleValue = string.Empty;
            }
            else
            {
                visibleValue = "none";
            }
            this.BindedObject.UpdateHtml(formId, HtmlAction.Display, visibleValue);

            // Showing or hiding the login form also recomputes link visibility, because the links
            // sit on that form and depend on current settings and state.
            if (formId == ID_FORM_LOGIN)
            {
                var settings = this.Settings;

                // The settings link appears only if some additional setting has Basic visibility
                // mode.
                this.linkSettings.Visible = settings.Count > 0 && settings.IsAny(i => i.VisibilityMode == VisibilityMode.Basic);
                // With Links null, the lifted comparison yields false and the link stays hidden.
                this.linkCustom1.Visible = connectionInfo.Links?.Count > 0;
                this.linkCustom2.Visible = connectionInfo.Links?.Count > 1;
            }
        }

        private void SetErrorText(string errorText)
        {
            string content = errorText;

            // Text containing the "<a class='link'" marker is written as HTML unchanged. Any other
            // text is cut to 250 characters and HTML-encoded, so a 300-character message shows its
            // first 250 characters. Null is written as null.
            if (content != null && !content.Contains("<a class='link'"))
            {
                content = HttpUtility.HtmlEncode(errorText[..Math.Min(errorText.Length, 250)]);
            }

            this.BindedObject.UpdateHtml(ID_ERROR_TEXT, HtmlAction.InnerHtml, content);
        }

        private void DisconnectAsync()
        {
            // Returns before setting the flag, so a later Offline state with no cached connection
            // removes nothing.
            if (this.connection == null)
                return;

            // Set before either path so that whichever disconnect completes, the Offline event
            // removes the connection.
            this.removeConnectionOnDisconnect = true;

            // When local orders exist for this connection, disconnecting goes through the
            // confirmation prompt instead of the background Disconnect call.
            if (Core.Instance.LocalOrders.Any(o => o.ConnectionId == connection.Id))
            {
                this.connection.DisconnectWithConfirmation($"Local Orders detected for {connection.Name}. They will be permanently deleted. Do you want to continue disconnecting?");
                return;
            }

            Task.Run(this.connection.Disconnect);
        }

        private void TryRemoveConnection()
        {
            // Removal can raise ConnectionRemoved, which clears this.connection; the lock keeps
            // the null check and the removal together.
            lock (this.connectionLocker)
            {
                if (this.connection == null)
                    return;

                Core.Instance.Connections.RemoveConnection(this.connection);
            }
        }

        private void ShowErrorForm(string errorText)
        {
            // Hiding the login form still runs the link-visibility update in SetFormVisibility.
            this.SetFormVisibility(ID_FORM_LOGIN, false);
            this.SetFormVisibility(ID_FORM_CONNECTED, false);
            this.SetFormVisibility(ID_FORM_CONNECTING, false);
            this.SetFormVisibility(ID_FORM_ERROR, true);
            this.SetErrorText(errorText);
        }
    }
}
