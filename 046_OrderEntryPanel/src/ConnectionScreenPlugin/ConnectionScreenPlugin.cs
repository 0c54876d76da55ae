/*
 * Drives the connections screen, which shows connections in two sections. The recent section has
 * one controller per recently used group, fed by the shared RecentConnectionManager. The other
 * section, connections_container, has one controller per remaining allowed group and can be
 * filtered by the search box. A group sits in only one section: adding it to recents removes it
 * from the other section, and removing it from recents repopulates the other section so it comes
 * back. SelectConnectionInfo keeps highlights and expanded groups in both sections in step with
 * the selected-connection controller. Initialize must run before Populate, which rebuilds
 * everything from scratch.
 */
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using ConnectionScreenPlugin.ViewControllers;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;



namespace ConnectionScreenPlugin
{
    public class ConnectionScreenPlugin : Plugin
    {
        /// <summary>
        /// Controllers for the all-connections section, keyed by group name; groups present in
        /// recentConnectionControllersCache are kept out of it.
        /// </summary>
        private readonly Dictionary<string, GroupConnectionViewController> controllersCacheByGroup;

        /// <summary>
        /// Holds the current selection; SelectConnectionInfo reads the old value from here before
        /// replacing it, so highlights can be cleared.
        /// </summary>
        private SelectedConnectionViewController selectedConnectionController;

        private TextBoxViewController searchViewController;

        /// <summary>
        /// Recent-section controllers keyed by group name; PopulateAllConnections skips any group
        /// found here.
        /// </summary>
        private readonly Dictionary<string, RecentConnectionViewController> recentConnectionControllersCache;

        private LabelViewController recentLabelController;

        /// <summary>
        /// Taken from the UPDATE_ACTION parameter in Populate and passed to each controller's
        /// constructor, so it must be set before controllers are built.
        /// </summary>
        private System.Action favoriteChangedCallback;
        /// <summary>
        /// Debounce state for the search box: the flag marks a pending filter and the counter
        /// counts timer ticks (see OnAsyncTimer).
        /// </summary>
        private bool needSearchConnectionsAsync = false;
        private int searchTimeDelayCounter = 0;

        public static PluginInfo GetInfo()
        {
            // Subscribes the shared manager to connection-state changes; its Initialize checks a
            // flag, so repeated calls subscribe once.
            RecentConnectionManager.Instance.Initialize();

            return new PluginInfo
            {
                Name = "ConnectionScreenPlugin",
                Title = "Connections",
                HelpURL = "https://help.tradingapp.example/getting-started/connections-manager",
                WindowParameters = new NativeWindowParameters(NativeWindowParameters.Screen)
                {
                    CachingBehavior = CachingBehavior.Always,
                    HeaderVisible = true,
                }
            };
        }

        public override Size DefaultSize => new Size(576, 488);

        /// <summary>
        /// Prototype of setting for plugin. Like editor parameter <see cref="SettingItem"/>.
        /// </summary>
        public static IList<SettingItem> GeneralSettings
        {
            // Wraps the manager's recent-group list in one group item named
            // RecentConnectionsManager, visible only at runtime.
            get
            {
                return new List<SettingItem>()
                {
                    new SettingItemGroup("RecentConnectionsManager", RecentConnectionManager.Instance.Settings){ VisibilityMode = VisibilityMode.OnlyInRuntime },
                };
            }

            set
            {
                // Applied only when that group is present and its value is a settings list;
                // otherwise the manager keeps its current list.
                if (value.GetItemByName("RecentConnectionsManager")?.Value is IList<SettingItem> innerSettings)
                {
                    RecentConnectionManager.Instance.Settings = innerSettings;
                }
            }
        }

        public ConnectionScreenPlugin() : base()
        {
            this.controllersCacheByGroup = new Dictionary<string, GroupConnectionViewController>();
            this.recentConnectionControllersCache = new Dictionary<string, RecentConnectionViewController>();
        }

        public override void Initialize()
        {
            base.Initialize();

            this.recentLabelController = new LabelViewController(this.Window.Browser, "recent_label_connections");
            this.recentLabelController.Initialize();

            this.selectedConnectionController = new SelectedConnectionViewController(this.Window.Browser);
            this.selectedConnectionController.Initialize();

            this.searchViewController = new TextBoxViewController(this.Window.Browser, "search_connections_textbox", true);
            this.searchViewController.Initialize();
            // Text changes feed the debounced search in OnAsyncTimer.
            this.searchViewController.OnTextChanged += SearchViewController_OnTextChanged;

            // From here on, reconnecting to a group already in recents moves it to the newest
            // position; before this, the manager records only groups it does not yet hold.
            RecentConnectionManager.Instance.AllowUpdateTimePosition = true;
            // Added and Modified arrive from a background task started by the manager; Removed can
            // also come synchronously from RemoveConnectionGroup.
            RecentConnectionManager.Instance.OnConnectionAdded += this.RecentConnectionsManager_OnConnectionInfoAdded;
            RecentConnectionManager.Instance.OnConnectionModified += this.RecentConnectionsManager_OnConnectionInfoModified;
            RecentConnectionManager.Instance.OnConnectionRemoved += this.RecentConnectionsManager_OnConnectionInfoRemoved;
        }

        public override void Populate(PluginParameters args = null)
        {
            // Initialize has not run yet, so there are no controllers to populate.
            if (this.selectedConnectionController == null)
            {
                return;
            }

            // Disposes all group controllers, empties the search text and clears the HTML
            // container before anything is rebuilt.
            this.Clear();

            base.Populate(args);

            this.selectedConnectionController?.Populate();
            this.searchViewController?.Populate();

            var connectionInfo = args?.GetParam("PARAMETER") as ConnectionInfo;
            // Read before any controller is built, because the callback is handed to each
            // controller's constructor.
            this.favoriteChangedCallback = args?.GetParam("UPDATE_ACTION") as System.Action;

            // Builds every allowed group first, because the recent cache is empty after Clear; the
            // loop below then moves each recent group out of this section.
            this.PopulateAllConnections(this.searchViewController?.Text);

            // Cache is a snapshot ordered oldest connection first.
            foreach (var groupName in RecentConnectionManager.Instance.Cache)
            {
                this.RecentConnectionsManager_OnConnectionInfoAdded(groupName);
            }

            // Falls back to the first allowed connection, then to any connection. If neither
            // exists, null is passed and SelectConnectionInfo clears the selection.
            this.SelectConnectionInfo(connectionInfo ?? this.GetAllowedConnectionInfo().FirstOrDefault() ?? Core.Instance.Connections.ConnectionsInfo.FirstOrDefault(), true);
            // Shows the recent label only if the manager holds any groups.
            this.UpdateRecentControllersContainer();
        }

        public override void OnKeyDown(NativeKeyEventArgs ev)
        {
            // Enter acts as the Connect button of the selected connection.
            if (ev.Key == NativeKey.Return)
            {
                this.selectedConnectionController.PerformConnectClick();
            }
            else
            {
                base.OnKeyDown(ev);
            }
        }

        protected override void OnWindowClose()
        {
            this.Clear();

            // Forgetting the selection leaves the next SelectConnectionInfo call with no old
            // highlight to clear.
            this.selectedConnectionController.ConnectionInfo = null;

            base.OnWindowClose();
        }

        public override void Localize()
        {
            base.Localize();
            // The label is localized here, so Initialize must have created it first.
            this.recentLabelController.Text = loc._("Recent connections");

            if (this.selectedConnectionController != null)
            {
                this.selectedConnectionController.Localize();
            }
        }

        public override void Dispose()
        {
            // Unsubscribed first so manager events can't reach controllers that Clear is about to
            // dispose.
            RecentConnectionManager.Instance.OnConnectionAdded -= this.RecentConnectionsManager_OnConnectionInfoAdded;
            RecentConnectionManager.Instance.OnConnectionModified -= this.RecentConnectionsManager_OnConnectionInfoModified;
            RecentConnectionManager.Instance.OnConnectionRemoved -= this.RecentConnectionsManager_OnConnectionInfoRemoved;

            this.Clear();

            this.selectedConnectionController.Dispose();

            if (this.searchViewController != null)
            {
                this.searchViewController.OnTextChanged -= SearchViewController_OnTextChanged;
                this.searchViewController.Dispose();
            }

            // Disposing the shared manager also drops its connection-state subscription and
            // empties its recent list; its Initialize must run again to resubscribe.
            RecentConnectionManager.Instance.Dispose();

            base.Dispose();
        }

        /// <summary>
        /// Clearing controls and cached data.
        /// </summary>
        private void Clear()
        {
            foreach (var kvp in this.controllersCacheByGroup)
            {
                kvp.Value.Dispose();
            }

            this.controllersCacheByGroup.Clear();

            foreach (var kvp in this.recentConnectionControllersCache)
            {
                // Recent controllers are also removed from the page; the all-connections
                // controllers are cleared with connections_container below.
                kvp.Value.Remove();
                kvp.Value.Dispose();
            }

            this.recentConnectionControllersCache.Clear();

            if (this.searchViewController != null)
            {
                this.searchViewController.Text = string.Empty;
            }

            this.Window.Browser.UpdateHtml("connections_container", HtmlAction.Clear);
        }

        /// <summary>
        /// Debounce for the search box. The first tick after a change raises the counter from 0 to
        /// 1, and the next tick filters with the current text. A further change between those ticks
        /// only keeps the flag set, so typing is applied once, two ticks after the first change.
        /// </summary>
        public override void OnAsyncTimer()
        {
            base.OnAsyncTimer();
            if (this.needSearchConnectionsAsync)
            {
                if (this.searchTimeDelayCounter == 1)
                {
                    this.PopulateAllConnections(this.searchViewController.Text);
                    this.needSearchConnectionsAsync = false;
                    this.searchTimeDelayCounter = 0;
                }
                else
                {
                    this.searchTimeDelayCounter++;
                }
            }
        }

        private void SearchViewController_OnTextChanged()
        {
            // Clearing the search restores the full list at once, without waiting for the timer.
            if (string.IsNullOrEmpty(this.searchViewController.Text))
            {
                this.PopulateAllConnections(this.searchViewController.Text);
            }
            else
            {
                this.needSearchConnectionsAsync = true;
            }
        }

        /// <summary>
        /// Event on recent connection groupInfo added handler.
        /// </summary>
        private void RecentConnectionsManager_OnConnectionInfoAdded(string groupInfo)
        {
            // Null or already shown groups are ignored, so repeated calls for the same group do
            // nothing.
            if (groupInfo == null || this.recentConnectionControllersCache.ContainsKey(groupInfo))
            {
                return;
            }

            // Collects the group's connections from the live connection list, sorted by name; a
            // group with no current connections gives an empty list.
            var connectionInfoList = Core.Instance.Connections.ConnectionsInfo
                .Where(ci => ci.Group.Equals(groupInfo))
                .OrderBy(ci => ci.Name).ToList();
            var controller = new RecentConnectionViewController(this.Window.Browser, connectionInfoList, (ci) =>
                 {
                     this.SelectConnectionInfo(ci);
                 }, this.favoriteChangedCallback);
            // The remove click only asks the manager; the controller is torn down when the manager
            // raises OnConnectionRemoved.
            controller.OnRemoveClick += this.RecentConnectionViewController_OnRemoveClick;

            controller.Initialize();
            controller.Populate();

            // Keeps each group in one section: it leaves all-connections as it enters recents.
            this.RemoveControllerFromAllConnection(groupInfo);
            this.recentConnectionControllersCache.Add(groupInfo, controller);

            this.UpdateRecentControllersContainer();

            // Reapplies the current selection so its row in the new controller is highlighted.
            if (this.selectedConnectionController.ConnectionInfo != null)
            {
                this.SelectConnectionInfo(this.selectedConnectionController.ConnectionInfo);
            }
        }

        private void RecentConnectionsManager_OnConnectionInfoModified(string groupInfo)
        {
            // Rebuilds the group's recent controller; all-connections is not repopulated, so the
            // group does not show up there in between.
            this.ProcessRemoveRecentConnection(groupInfo);
            this.RecentConnectionsManager_OnConnectionInfoAdded(groupInfo);
        }

        private void RecentConnectionsManager_OnConnectionInfoRemoved(string groupInfo)
        {
            // Repopulates all-connections so the removed group appears there again.
            this.ProcessRemoveRecentConnection(groupInfo, true);
        }

        private void RecentConnectionViewController_OnRemoveClick(string groupName, RecentConnectionViewController sender)
        {
            RecentConnectionManager.Instance.RemoveConnectionGroup(groupName);
        }

        /// <summary>
        /// First clears the highlight on the old selection in both sections, then highlights and
        /// expands the new one. A null connectionInfo clears the selection.
        /// </summary>
        private void SelectConnectionInfo(ConnectionInfo connectionInfo, bool scrollInfoView = false)
        {
            // The old highlight is cleared in both sections before the selection changes; each
            // lookup goes through the group's controller in that section's cache.
            var controller = this.FindControllerFromAllConnections(this.selectedConnectionController.ConnectionInfo);
            if (controller != null)
            {
                controller.Selected = false;
            }

            controller = this.FindControllerFromRecentConnections(this.selectedConnectionController.ConnectionInfo);
            if (controller != null)
            {
                controller.Selected = false;
            }

            if (!object.Equals(connectionInfo, this.selectedConnectionController.ConnectionInfo))
            {
                this.selectedConnectionController.ConnectionInfo = connectionInfo;
            }

            controller = this.FindControllerFromAllConnections(this.selectedConnectionController.ConnectionInfo);
            if (controller != null)
            {
                controller.Selected = true;

                // Expands the containing group if it is collapsed, so the highlighted row can be
                // seen.
                if (this.controllersCacheByGroup.TryGetValue(this.selectedConnectionController.ConnectionInfo.Group, out var gc)
                    && gc != controller
                    && gc.IsCollapsed)
                {
                    gc.IsCollapsed = false;
                }

                if (scrollInfoView)
                {
                    controller.ScrollIntoView();
                }
            }

            controller = this.FindControllerFromRecentConnections(this.selectedConnectionController.ConnectionInfo);
            if (controller != null)
            {
                controller.Selected = true;

                // Same expansion for the recent section; a connection is highlighted in whichever
                // section holds its group.
                if (this.recentConnectionControllersCache.TryGetValue(this.selectedConnectionController.ConnectionInfo.Group, out var rc)
                    && rc != controller
                    && rc.IsCollapsed)
                {
                    rc.IsCollapsed = false;
                }

                if (scrollInfoView)
                {
                    controller.ScrollIntoView();
                }
            }
        }

        private void ProcessRemoveRecentConnection(string groupInfo, bool populateAllConnections = false)
        {
            // Unhooks the handler before disposing, so a stale controller can't trigger another
            // removal.
            if (this.recentConnectionControllersCache.TryGetValue(groupInfo, out var controller))
            {
                controller.OnRemoveClick -= this.RecentConnectionViewController_OnRemoveClick;
                controller.Remove();
                controller.Dispose();
                this.recentConnectionControllersCache.Remove(groupInfo);
            }

            // Captured before repopulating because that disposes the group controllers;
            // SelectConnectionInfo then highlights it in the new ones.
            var selected = this.selectedConnectionController.ConnectionInfo;
            if (populateAllConnections)
            {
                this.PopulateAllConnections(this.searchViewController.Text);
            }

            if (selected != null)
            {
                this.SelectConnectionInfo(selected);
            }

            this.UpdateRecentControllersContainer();
        }

        private void PopulateAllConnections(string filterName = null)
        {
            // Iterates a copy because RemoveControllerFromAllConnection deletes from this
            // dictionary.
            foreach (var kvp in this.controllersCacheByGroup.ToList())
            {
                this.RemoveControllerFromAllConnection(kvp.Key);
            }


            // Each entry is one group name with its allowed connections sorted by name.
            foreach (var kvp in this.GetAllowedConnectionInfo()
                                    .OrderBy(ci => ci.Group)
                                    .GroupBy(ci => ci.Group)
                                    .ToDictionary(k => k.Key, v => v.ToList().OrderBy(ci => ci.Name).ToList()))
            {
                if (this.recentConnectionControllersCache.ContainsKey(kvp.Key))
                {
                    //In recent connections list
                    continue;
                }

                // Name filter
                if (!string.IsNullOrEmpty(filterName))
                {
                    // A group stays if any of its connection names contains the search text,
                    // ignoring case, and the whole group is then shown; e.g. "demo" keeps a group
                    // holding "Demo Feed" together with its other members.
                    if (kvp.Value.FirstOrDefault(info => info.Name.Contains(this.searchViewController.Text, System.StringComparison.InvariantCultureIgnoreCase)) == null)
                    {
                        continue;
                    }
                }

                var controller = new GroupConnectionViewController(this.Window.Browser, kvp.Value.ToList(), (ci) =>
                 {
                     this.SelectConnectionInfo(ci);
                 }, this.favoriteChangedCallback, "connections_container");
                controller.Initialize();
                controller.Populate();

                this.controllersCacheByGroup.Add(kvp.Key, controller);
            }
        }

        private void RemoveControllerFromAllConnection(string groupInfo)
        {
            // Does nothing when the group has no controller in this section.
            if (this.controllersCacheByGroup.TryGetValue(groupInfo, out var cController))
            {
                cController.Dispose();
                this.controllersCacheByGroup.Remove(groupInfo);
                cController.Remove();
            }
        }

        private ConnectionViewController FindControllerFromAllConnections(ConnectionInfo connectionInfo)
        {
            // Null means no selection, so there is nothing to highlight.
            if (connectionInfo == null)
                return null;

            if (this.controllersCacheByGroup.TryGetValue(connectionInfo.Group, out var controller))
            {
                return controller.FindController(connectionInfo);
            }
            return null;
        }

        private ConnectionViewController FindControllerFromRecentConnections(ConnectionInfo connectionInfo)
        {
            if (connectionInfo == null)
                return null;

            if (this.recentConnectionControllersCache.TryGetValue(connectionInfo.Group, out var controller))
            {
                return controller.FindController(connectionInfo);
            }
            return null;
        }

        private void UpdateRecentControllersContainer()
        {
            // Follows the manager's list, not the controller cache.
            this.recentLabelController.Visible = RecentConnectionManager.Instance.HasItems;
        }

        private List<ConnectionInfo> GetAllowedConnectionInfo()
        {
            var cvs = Core.Instance.Connections.ConnectionsInfo;
            var allowed = new List<ConnectionInfo>();

            foreach (var connectionInfo in cvs)
            {
                // Drops connections that branding hides under Vendors, matched by vendor name,
                // vendor name plus a Vendor suffix, or connection name; e.g. vendor X is checked
                // as both X and XVendor.
                if (Application.Instance.BrandingInformation.IsItemHidden("Vendors", connectionInfo.VendorName) ||
                    Application.Instance.BrandingInformation.IsItemHidden("Vendors", $"{connectionInfo.VendorName}Vendor") ||
                    Application.Instance.BrandingInformation.IsItemHidden("Vendors", connectionInfo.Name))
                {
                    continue;
                }
                allowed.Add(connectionInfo);
            }

            return allowed;
        }
    }
}
