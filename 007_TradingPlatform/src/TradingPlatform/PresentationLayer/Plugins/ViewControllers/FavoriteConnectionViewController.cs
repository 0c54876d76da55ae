/*
 * Renders one favourite-connection entry and keeps its name, status colour and status text in step
 * with the platform's connection list. OnPopulate finds the live Connection by
 * ConnectionInfo.ConnectionId. The entry then tracks it through the collection's added, removed,
 * state, ping and rename events, which OnInitialize subscribes and Dispose drops. Left clicks go
 * to owners through ConnectionClicked. A right click opens a native context menu whose entries
 * either raise ConnectionRequested, or clear the favourite flag and raise FavoriteStatusUpdated.
 * UpdateConnectionState resets the colour classes, applies the ones for the current state and then
 * refreshes the text.
 */
namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers
{
    using System;
    using System.Collections.Generic;
    using System.Text;
    using TradingPlatform.BusinessLayer;

    public class FavoriteConnectionViewController : TemplateViewController
    {
        #region Consts

        private const string connectionConst = "connection";
        private const string nameConst = "name";
        private const string pingContainerConst = "ping_container";
        private const string pingValueIdConst = "ping_value";
        private const string disconnectedConst = "disconnected";
        /// <summary>
        /// The last five constants are the status colour classes that UpdateConnectionState removes
        /// and adds.
        /// </summary>
        private const string activeConst = "active";
        private const string warningConst = "warning";
        private const string connectingConst = "connecting";
        private const string errorConst = "error";

        #endregion Consts

        #region Variables

        /// <summary>
        /// Live connection matching ConnectionInfo. It is set by OnPopulate or OnConnectionAdded
        /// and cleared by OnConnectionRemoved, so reads go through ?.
        /// </summary>
        private Connection connection;
        /// <summary>
        /// Set when the toggle entry is used while the connection is connected or connecting. The
        /// next state change that leaves this connection Disconnected removes it from Core and
        /// clears the flag.
        /// </summary>
        private bool removeConnectionOnDisconnection;

        #endregion Variables

        #region Events

        public event Action<ConnectionInfo> ConnectionClicked;
        public event Action<ConnectionInfo> ConnectionRequested;
        public event Action FavoriteStatusUpdated;

        #endregion Events

        #region Properties

        public ConnectionInfo ConnectionInfo { get; private set; }

        /// <summary>
        /// Last status text written to the page, used to skip rewriting identical text on every
        /// ping.
        /// </summary>
        private string readableStatus;
        /// <summary>
        /// Id of the status element; it carries the colour classes and also receives the status
        /// text from UpdateConnectionStatusText.
        /// </summary>
        private readonly string statusColorId;

        #endregion Properties

        #region Constructors

        public FavoriteConnectionViewController(IHtmlBindable bindedObject, ConnectionInfo connectionInfo)
            : base(bindedObject, "favorite_connection", null)
        {
            this.ConnectionInfo = connectionInfo;
            this.statusColorId = this.ElementId + "-status";
        }

        #endregion Constructors

        #region Procedures

        protected override void OnInitialize()
        {
            base.OnInitialize();
            Core.Instance.Connections.ConnectionAdded += this.OnConnectionAdded;
            Core.Instance.Connections.ConnectionRemoved += this.OnConnectionRemoved;
            Core.Instance.Connections.ConnectionStateChanged += this.OnConnectionStateChanged;
            Core.Instance.Connections.PingUpdated += this.OnConnectionStateChanged;
            Core.Instance.Connections.ConnectionInfoRenamed += this.OnConnectionInfoRenamed;
        }

        protected override void OnPopulate()
        {
            base.OnPopulate();

            this.BindedObject.UpdateHtml(this.ElementId, HtmlAction.RemoveClass, "hide");
            // Looked up on each populate, so the entry uses whichever connection is currently
            // registered under the id.
            this.connection = Core.Instance.Connections[this.ConnectionInfo.ConnectionId];
            this.UpdateConnectionName();
            this.UpdateConnectionState();
        }

        protected override void SubscribeEvents()
        {
            this.BindedObject.AddEventHandler(this.ElementId, "click", this.OnConnectionClick, true, false);
            this.BindedObject.AddEventHandler(this.ElementId, "contextmenu", this.OnRightClick, true, false);
        }

        ///<summary>Creates and opens a context menu with a button to delete a connection from List of Favorite connections</summary>
        private void OnRightClick(string elementId, object eventArgs)
        {
            // The menu text follows the state: Disconnect while connected or connecting, Connect
            // otherwise.
            var deficationText = this.ConnectionInfo.ConnectionState == ConnectionState.Connected || this.ConnectionInfo.ConnectionState == ConnectionState.Connecting
                ? loc._("loc.Disconnect")
                : loc._("loc.Connect");

            var menu = new NativeContextMenu()
            {
                MenuType = ContextMenuType.Text,
                Items = new List<NativeMenuItem> { new NativeMenuItem() { Text = deficationText, Action = this.OnToogleConnectionMenuItemClick } }
            };

            menu.Items.Add(new NativeMenuItem() { Text = loc._("loc.Delete"), Action = this.OnDeleteConnectionFromListClick });

            var parameters = new PluginParameters("parameter", menu)
                .Add("Position", menu.Position);

            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin()
            {
                Name = "NativeContextMenu",
                Parameters = parameters
            });
        }

        ///<summary>ToogleConnection (Disconnect or Connect by clicking button)</summary>
        private void OnToogleConnectionMenuItemClick(NativeMenuItem item)
        {
            // Owners handle the request. The flag is set only when the entry was connected or
            // connecting, so the later drop to Disconnected also removes the connection.
            this.ConnectionRequested?.Invoke(this.ConnectionInfo);

            if (this.ConnectionInfo.ConnectionState == ConnectionState.Connected || this.ConnectionInfo.ConnectionState == ConnectionState.Connecting)
                this.removeConnectionOnDisconnection = true;
        }

        ///<summary>Delete Connection from List by clicking button</summary>
        private void OnDeleteConnectionFromListClick(NativeMenuItem item)
        {
            // Only the favourite flag is cleared here; handlers of FavoriteStatusUpdated react to
            // the change.
            this.ConnectionInfo.IsFavourite = false;
            this.FavoriteStatusUpdated?.Invoke();
        }

        protected override void UnsubscribeEvents()
        {
            this.BindedObject.RemoveEventHandler(this.ElementId, "click", this.OnConnectionClick);
            this.BindedObject.RemoveEventHandler(this.ElementId, "contextmenu", this.OnRightClick);
        }

        private void OnConnectionClick(string elementId, object eventArgs)
        {
            this.ConnectionClicked?.Invoke(this.ConnectionInfo);
        }

        private void UpdateConnectionStatusText(ConnectionStateChangedEventArgs value = null)
        {
            string readableState;

            switch (this.ConnectionInfo.ConnectionState)
            {
                case ConnectionState.Connected:
                    var pingTime = this.connection?.PingTime;
                    var roundTripTime = this.connection?.RoundTripTime;

                    // Shows plain Connected when the ping_mode setting is a boxed true or when
                    // neither timing is known; otherwise the timing text is built.
                    if (Application.Instance.Settings.GetSettingValue("ping_mode") is true || !pingTime.HasValue && !roundTripTime.HasValue)
                    {
                        readableState = loc._("loc.Connected");
                    }
                    else
                    {
                        // With a ping of 42.7 ms and a round trip of 80.2 ms this gives "P: 42 ms
                        // | RTT: 80 ms " using the localized unit. The int casts truncate, and the
                        // separator appears only when both timings are present.
                        var builder = new StringBuilder();

                        if (pingTime.HasValue)
                            builder.Append($"P: {(int)pingTime.Value.TotalMilliseconds} {loc._("loc.ms")}");

                        if (pingTime.HasValue && roundTripTime.HasValue)
                            builder.Append(" | ");

                        if (roundTripTime.HasValue)
                            builder.Append($"RTT: {(int)roundTripTime.Value.TotalMilliseconds} {loc._("loc.ms")} ");

                        readableState = builder.ToString();
                    }

                    break;
                case ConnectionState.Connecting:
                    readableState = loc._("loc.Connecting");
                    break;
                default:
                    // Any other state reads as an error when the last connection attempt ended in
                    // Error, and as disconnected otherwise.
                    readableState = this.connection?.LastConnectionResult?.State == ConnectionState.Error
                        ? loc._("loc.ConnectionError")
                        : loc._("loc.Disconnected");
                    break;
            }

            // The page is written only when the text differs from the cached one.
            if (readableState != this.readableStatus)
            {
                this.readableStatus = readableState;
                this.BindedObject.UpdateHtml(this.ElementId + "-status", HtmlAction.SetInnerHtml, readableState);
            }

        }

        private void OnConnectionStateChanged(object sender, ConnectionStateChangedEventArgs e)
        {
            // The handler receives changes for every connection, so it filters by id first.
            if (sender is Connection connection && connection.Id == this.ConnectionInfo.ConnectionId)
            {
                // Error followed by Disconnected is ignored, so the error colour and text stay on
                // screen.
                if (e.NewState == ConnectionState.Disconnected && e.PreviousState == ConnectionState.Error)
                    return;

                this.UpdateConnectionState(e);

                // Completes a disconnect started from the context menu. Once this connection
                // reports Disconnected it is removed from Core, and the flag is reset so this
                // happens once.
                if (this.removeConnectionOnDisconnection && connection.State == ConnectionState.Disconnected)
                {
                    Core.Instance.Connections.RemoveConnection(connection);
                    this.removeConnectionOnDisconnection = false;
                }
            }
        }

        private void UpdateConnectionState(ConnectionStateChangedEventArgs value = null)
        {
            // All five state classes are removed first so that only classes for the current state
            // remain after the switch. This happens even when ConnectionInfo is null.
            this.BindedObject.UpdateHtml(this.statusColorId, HtmlAction.RemoveClass, activeConst);
            this.BindedObject.UpdateHtml(this.statusColorId, HtmlAction.RemoveClass, disconnectedConst);
            this.BindedObject.UpdateHtml(this.statusColorId, HtmlAction.RemoveClass, warningConst);
            this.BindedObject.UpdateHtml(this.statusColorId, HtmlAction.RemoveClass, connectingConst);
            this.BindedObject.UpdateHtml(this.statusColorId, HtmlAction.RemoveClass, errorConst);

            if (this.ConnectionInfo is null)
                return;

            switch (this.ConnectionInfo.ConnectionState)
            {
                case ConnectionState.Connected:
                    this.BindedObject.UpdateHtml(this.statusColorId, HtmlAction.AddClass, activeConst);
                    // This is the only branch that removes warning from the
                    // -connection_status-unsaved element; the other branches add it.
                    this.BindedObject.UpdateHtml(this.ElementId + "-connection_status-unsaved", HtmlAction.RemoveClass, warningConst);
                    break;
                case ConnectionState.Connecting:
                    this.BindedObject.UpdateHtml(this.statusColorId, HtmlAction.AddClass, warningConst);
                    this.BindedObject.UpdateHtml(this.statusColorId, HtmlAction.AddClass, connectingConst);
                    this.BindedObject.UpdateHtml(this.ElementId + "-connection_status-unsaved", HtmlAction.AddClass, warningConst);
                    break;

                case ConnectionState.Fail:
                    this.BindedObject.UpdateHtml(this.statusColorId, HtmlAction.AddClass, disconnectedConst);
                    this.BindedObject.UpdateHtml(this.ElementId + "-connection_status-unsaved", HtmlAction.AddClass, warningConst);
                    break;

                case ConnectionState.Error:
                    this.ErrorState();
                    break;

                default:
                    // When the change came from Error, no class is added. The null case comes from
                    // OnPopulate and OnConnectionRemoved.
                    if (value is null || value.PreviousState != ConnectionState.Error)
                    {
                        // A last connection result of Error gives the error look. This matches the
                        // ConnectionError text that UpdateConnectionStatusText picks for the same
                        // case.
                        if (this.connection?.LastConnectionResult?.State == ConnectionState.Error)
                            this.ErrorState();
                        else
                        {
                            this.BindedObject.UpdateHtml(this.statusColorId, HtmlAction.AddClass, warningConst);
                            this.BindedObject.UpdateHtml(this.ElementId + "-connection_status-unsaved", HtmlAction.AddClass, warningConst);
                        }
                    }

                    break;
            }
            this.UpdateConnectionStatusText(value);
        }

        public void Remove()
        {
            // Removes the entry element from the page; the event subscriptions stay in place until
            // Dispose.
            this.BindedObject.UpdateHtml(this.ElementId, HtmlAction.RemoveElement, string.Empty);
        }

        public override void Dispose()
        {
            // Unsubscribes the same five handlers that OnInitialize added, so the collection's
            // events stop calling this controller.
            Core.Instance.Connections.ConnectionAdded -= this.OnConnectionAdded;
            Core.Instance.Connections.ConnectionRemoved -= this.OnConnectionRemoved;
            Core.Instance.Connections.ConnectionStateChanged -= this.OnConnectionStateChanged;
            Core.Instance.Connections.PingUpdated -= this.OnConnectionStateChanged;
            Core.Instance.Connections.ConnectionInfoRenamed -= this.OnConnectionInfoRenamed;

            base.Dispose();
        }

        private void OnConnectionAdded(Connection connection)
        {
            // Picks up a connection created after OnPopulate, so later refreshes have timings and
            // a last result to read.
            if (this.ConnectionInfo.ConnectionId == connection.Id)
                this.connection = connection;
        }

        private void OnConnectionRemoved(Connection connection)
        {
            // Drops the reference and redraws, so the default branch no longer sees the removed
            // connection's last result.
            if (this.ConnectionInfo.ConnectionId == connection.Id)
            {
                this.connection = null;
                this.UpdateConnectionState();
            }
        }

        /// <summary>
        /// This overload refreshes only the status text, without touching the colour classes.
        /// </summary>
        private void OnConnectionStateChanged()
        {
            this.UpdateConnectionStatusText();
        }

        private void OnConnectionInfoRenamed(ConnectionInfo connectionInfo)
        {
            this.UpdateConnectionName();
        }

        private void UpdateConnectionName()
        {
            this.BindedObject.UpdateHtml(
                this.ElementId + "-name",
                HtmlAction.SetInnerHtml,
                this.ConnectionInfo.Name);
        }

        private void ErrorState()
        {
            this.BindedObject.UpdateHtml(this.statusColorId, HtmlAction.AddClass, errorConst);
            this.BindedObject.UpdateHtml(this.ElementId + "-connection_status-unsaved", HtmlAction.AddClass, warningConst);
        }
        #endregion Procedures
    }
}
