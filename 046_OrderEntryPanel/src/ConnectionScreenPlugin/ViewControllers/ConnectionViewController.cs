/*
 * Renders one connection as an HTML element and keeps it in step with the platform's connection
 * registry. The constructor derives the ids of the element's parts. OnInitialize hooks the
 * favourite buttons and the global Core connection events, which Dispose must unhook. OnPopulate
 * looks up the live Connection by id, then draws the status, name and favourite state. Clicks
 * report the row's ConnectionInfo through the selection delegate. The context menu is shown by
 * sending a command that opens a separate plugin. ConnectionInfo may be null, as a group row in
 * multiple-connection mode sets it; every handler checks for null first and then does nothing.
 */
using System;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace ConnectionScreenPlugin.ViewControllers
{
    internal class ConnectionViewController : TemplateViewController
    {
        /// <summary>
        /// CSS classes put on the status element; UpdateConnectionState clears all of them, plus
        /// "error", before adding at most one.
        /// </summary>
        private const string CLASS_CONNECTING = "connecting";
        private const string CLASS_CONNECTED = "connected";
        private const string CLASS_WARNING = "warning";

        /// <summary>
        /// Can be null; Dispose sets it to null, and derived group rows clear it when they hold
        /// sub-connections.
        /// </summary>
        public ConnectionInfo ConnectionInfo { get; protected set; }

        protected readonly Action<ConnectionInfo> setCurrentConnectionInfoDelegate;
        protected readonly Action favoriteChangedCallback;

        /// <summary>
        /// The element that gets the "active" class for selection; a derived class can point it at
        /// an inner element instead of the main one.
        /// </summary>
        protected virtual string ContainerId => MainElementId;

        /// <summary>
        /// Write-only: the text goes straight into the name element of the page, and nothing is
        /// kept in the controller.
        /// </summary>
        protected string Name { set => this.BindedObject.UpdateHtml(this.nameId, HtmlAction.Text, value); }

        /// <summary>
        /// The live connection matching ConnectionInfo.ConnectionId, or null until it is found; the
        /// add and remove events rebind it.
        /// </summary>
        private Connection connection;
        private readonly string nameId;
        private readonly string statusId;
        private readonly string favoriteId;
        private readonly string favoriteId1;
        private readonly ButtonViewController buttonFavorite;
        private readonly ButtonViewController buttonFavorite1;
        /// <summary>
        /// Only tracks the flag for the getter; the page state is changed by the setter.
        /// </summary>
        private bool selected;

        public bool Selected
        {
            get => this.selected;
            set
            {
                this.selected = value;

                if (this.selected)
                    this.BindedObject.UpdateHtml(this.ContainerId, HtmlAction.AddClass, "active");
                else
                    this.BindedObject.UpdateHtml(this.ContainerId, HtmlAction.RemoveClass, "active");
            }
        }

        protected override string MainElementId => this.ElementId;

        /// <summary>
        /// templateName and parentId go to the base, which builds the element; the two delegates
        /// are stored and may be null.
        /// </summary>
        public ConnectionViewController(
            IHtmlBindable bindedObject,
            ConnectionInfo connectionInfo,
            string templateName,
            string parentId,
            Action<ConnectionInfo> setCurrentConnectionInfoDelegate,
            Action favoriteChangedCallback)
            : base(bindedObject, templateName, parentId)
        {
            this.ConnectionInfo = connectionInfo;
            this.setCurrentConnectionInfoDelegate = setCurrentConnectionInfoDelegate;
            this.favoriteChangedCallback = favoriteChangedCallback;

            // Part ids are ElementId plus a suffix, so an ElementId of "c1" gives "c1:name" and
            // "c1:status"; every UpdateHtml and class call targets elements by these ids.
            this.nameId = this.ElementId + ":name";
            this.statusId = this.ElementId + ":status";
            this.favoriteId = this.ElementId + ":favorite";
            this.favoriteId1 = this.ElementId + ":favorite1";
            // Both favourite buttons share the same handler, so either one toggles the same flag.
            this.buttonFavorite = new ButtonViewController(this.BindedObject, this.favoriteId);
            this.buttonFavorite1 = new ButtonViewController(this.BindedObject, this.favoriteId1);
        }

        protected override void OnInitialize()
        {
            base.OnInitialize();

            this.buttonFavorite.Initialize();
            this.buttonFavorite.Click += this.ButtonFavorite_Click;

            this.buttonFavorite1.Initialize();
            this.buttonFavorite1.Click += this.ButtonFavorite_Click;

            // These are subscriptions on a global object. Without the matching removals in
            // Dispose, the events would keep calling a discarded controller.
            Core.Instance.Connections.ConnectionAdded += this.Connections_ConnectionAdded;
            Core.Instance.Connections.ConnectionStateChanged += this.Connections_ConnectionStateChanged;
            Core.Instance.Connections.ConnectionRemoved += this.Connections_ConnectionRemoved;
            Core.Instance.Connections.ConnectionInfoRenamed += this.Connections_ConnectionInfoRenamed;
        }

        protected override void OnPopulate()
        {
            base.OnPopulate();

            // The indexer is given the id from ConnectionInfo; the handlers below replace this
            // value when the connection is later added or removed.
            if (this.ConnectionInfo != null)
                this.connection = Core.Instance.Connections[this.ConnectionInfo.ConnectionId];

            this.buttonFavorite.Populate();

            // The connection must be looked up before this call, because the error check reads its
            // last connection result.
            this.UpdateConnectionState();
            this.UpdateName();
            this.UpdateFavoriteButtonState();
        }

        protected override void SubscribeEvents()
        {
            // Clicks and right-clicks on the whole element are routed to virtual handlers, so
            // derived rows can change what they do.
            this.BindedObject.AddEventHandler(this.MainElementId, "onclick", this.OnClick, valueArgument: "value");
            this.BindedObject.AddEventHandler(this.MainElementId, "oncontextmenu", this.OnContextMenu, valueArgument: "value");
        }

        protected override void UnsubscribeEvents()
        {
            this.BindedObject.RemoveEventHandler(this.MainElementId, "onclick", this.OnClick);
            this.BindedObject.RemoveEventHandler(this.MainElementId, "oncontextmenu", this.OnContextMenu);
        }

        public override void Dispose()
        {
            Core.Instance.Connections.ConnectionAdded -= this.Connections_ConnectionAdded;
            Core.Instance.Connections.ConnectionStateChanged -= this.Connections_ConnectionStateChanged;
            Core.Instance.Connections.ConnectionRemoved -= this.Connections_ConnectionRemoved;
            Core.Instance.Connections.ConnectionInfoRenamed -= this.Connections_ConnectionInfoRenamed;

            // Clearing this makes any handler that still fires afterwards return early at its null
            // check.
            this.ConnectionInfo = null;

            base.Dispose();
        }

        #region Handlers

        private void ButtonFavorite_Click(object sender, EventArgs e)
        {
            if (this.ConnectionInfo == null)
                return;

            // The flag is flipped first, then the button is redrawn from it, and only then is the
            // owner told, so the callback sees the new value.
            this.ConnectionInfo.IsFavourite = !this.ConnectionInfo.IsFavourite;
            this.UpdateFavoriteButtonState();

            this.favoriteChangedCallback?.Invoke();
        }

        protected virtual void OnClick(string elementId, object args) => this.Select();

        public void Select()
        {
            // Selecting does nothing for a group row without its own ConnectionInfo or when no
            // delegate was given.
            if (this.ConnectionInfo == null || this.setCurrentConnectionInfoDelegate == null)
                return;

            this.setCurrentConnectionInfoDelegate(this.ConnectionInfo);
        }

        /// <summary>
        /// Deletes the element from the page. It does not unhook events, so callers also need
        /// Dispose.
        /// </summary>
        public void Remove() => this.BindedObject.UpdateHtml(this.ElementId, HtmlAction.Remove, string.Empty);

        protected virtual void OnContextMenu(string elementId, object args)
        {
            if (this.ConnectionInfo == null)
                return;

            var contextMenu = new NativeContextMenu()
            {
                MenuType = ContextMenuType.Default,
                Items = new()
                {
                    new NativeMenuItem(){ Text = "Rename", Action = this.OnRename },
                    new NativeMenuItem(){ Text = "Delete", Action = this.OnDelete, Enabled = ConnectionInfo.CreationType == ConnectionCreationType.Custom },
                }
            };

            // The menu is shown by a separate plugin, named here, which receives the menu object
            // and its position as parameters.
            var openPluginCommand = new ApplicationCommandOpenPlugin()
            {
                Name = "ContextMenuPlugin",
                Parameters = new PluginParameters("PARAMETER", contextMenu)
                    .Add("POSITION", contextMenu.Position),
            };

            Application.Instance.SendCommand(openPluginCommand);
        }

        private void OnRename(NativeMenuItem item)
        {
            if (this.ConnectionInfo == null)
                return;

            // The ConnectionInfo itself is handed to the rename plugin; when a rename is reported,
            // the ConnectionInfoRenamed handler refreshes the text.
            var openPluginCommand = new ApplicationCommandOpenPlugin()
            {
                Name = "RenamePlugin",
                Parameters = new PluginParameters("PARAMETER", this.ConnectionInfo)
                    .Add("TITLE", "Rename")
                    .Add("TEXT", "Connection name"),
            };

            Application.Instance.SendCommand(openPluginCommand);
        }

        private void OnDelete(NativeMenuItem item)
        {
            if (this.ConnectionInfo == null)
                return;

            var parameters = new MessageBoxParameters()
            {
                Message = $"Are you sure you want to delete connection {this.ConnectionInfo.Name}",
                Buttons = MessageBoxButton.YesNo,
                Callback = result =>
                {
                    if (result == MessageBoxResult.Yes)
                        Core.Instance.Connections.RemoveConnectionInfo(this.ConnectionInfo);
                },
            };

            Application.Instance.Notifications.ShowMessageBox(parameters, "deleteConnectionInfo");

        }

        #endregion

        #region Connection updates handlers

        private void Connections_ConnectionAdded(Connection connection)
        {
            if (this.ConnectionInfo == null)
                return;

            // This lets a row that was created before its Connection existed attach to it once the
            // connection appears.
            if (this.ConnectionInfo.ConnectionId == connection.Id)
                this.connection = connection;
        }

        private void Connections_ConnectionStateChanged(object sender, ConnectionStateChangedEventArgs e)
        {
            if (this.ConnectionInfo == null)
                return;

            var connection = sender as Connection;
            if (connection == null)
                return;

            if (connection.Id != this.ConnectionInfo.ConnectionId)
                return;

            // A move from Error to Closed does not redraw the status, so the element keeps what
            // was drawn for the error.
            if (e.NewState == ConnectionState.Closed && e.PreviousState == ConnectionState.Error)
                return;

            this.UpdateConnectionState();
        }

        private void Connections_ConnectionRemoved(Connection connection)
        {
            if (this.ConnectionInfo == null)
                return;

            if (this.ConnectionInfo.ConnectionId == connection.Id)
            {
                // Once the connection is null, the status falls back to
                // ConnectionInfo.ConnectionState alone.
                this.connection = null;
                this.UpdateConnectionState();
            }
        }

        private void Connections_ConnectionInfoRenamed(ConnectionInfo connectionInfo)
        {
            // Infos are matched with Equals rather than by id.
            if (!connectionInfo.Equals(this.ConnectionInfo))
                return;

            this.UpdateName();
        }
        #endregion

        protected void UpdateConnectionState()
        {
            if (this.ConnectionInfo == null)
                return;

            this.RemoveClass(CLASS_CONNECTING, this.statusId);
            this.RemoveClass(CLASS_CONNECTED, this.statusId);
            this.RemoveClass("error", this.statusId);
            this.RemoveClass(CLASS_WARNING, this.statusId);

            // An error in the connection's last result takes precedence over the state stored on
            // ConnectionInfo, and it ends the method.
            if (this.connection?.LastConnectionResult?.State == ConnectionState.Error)
            {
                this.AddClass("error", this.statusId);
                return;
            }

            switch (this.ConnectionInfo.ConnectionState)
            {
                case ConnectionState.Connecting:
                    this.AddClass(CLASS_CONNECTING, this.statusId);
                    break;
                case ConnectionState.Connected:
                    this.AddClass(CLASS_CONNECTED, this.statusId);
                    break;
                case ConnectionState.Error:
                    this.AddClass("error", this.statusId);
                    break;
                // Reconnecting and Reconnected are both drawn with the same class as Connecting.
                case ConnectionState.Reconnecting:
                case ConnectionState.Reconnected:
                    this.AddClass(CLASS_CONNECTING, this.statusId);
                    break;
                // Other states leave the status with no class, since all four were removed above.
                default:
                    break;
            }
        }

        protected virtual void UpdateName()
        {
            if (this.ConnectionInfo == null)
                return;


            // These two names get " (Welteno)" added for display only. The stored name stays as it
            // is.
            if (this.ConnectionInfo.Name == "Lorbeza")
            {
                this.Name = this.ConnectionInfo.Name + " (Welteno)";
                return;
            }
            if (this.ConnectionInfo.Name == "ZenvoMex")
            {
                this.Name = this.ConnectionInfo.Name + " (Welteno)";
                return;
            }
            this.Name = this.ConnectionInfo.Name;
        }

        protected void UpdateFavoriteButtonState()
        {
            // A null ConnectionInfo counts as not favourite and clears the "active" class.
            if (this.ConnectionInfo?.IsFavourite == true)
            {
                this.AddClass("active", this.favoriteId);
            }
            else
            {
                this.RemoveClass("active", this.favoriteId);
            }
        }
    }
}
