/*
 * Shows a set of connection infos that share one Group as a single row. With one info, the row
 * acts as that connection. With several, it has no ConnectionInfo and holds a child row for each
 * info in its ":subconnections" element, and a click expands or collapses them. The add button
 * turns a single row into a list, creates a custom connection named from the group and selects it.
 * When the registry removes an info of this group, the child row goes away. The neighbour is then
 * selected, and the row returns to single mode once one child remains.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace ConnectionScreenPlugin.ViewControllers
{
    internal class GroupConnectionViewController : ConnectionViewController
    {
        private const string CLASS_SUBS = "subs";
        private const string CLASS_OPEN = "open";

        /// <summary>
        /// With group "G", namePrefix becomes "G #", and generated names are "G #1", "G #2" and so
        /// on.
        /// </summary>
        private const char NAME_SEPARATOR = '#';

        /// <summary>
        /// Selection highlighting goes to the ":container" element rather than the main element.
        /// </summary>
        protected override string ContainerId => this.containerId;
        public bool IsCollapsed
        {
            get => this.isCollapsed;
            set
            {
                this.isCollapsed = value;
                // Collapsed means the "open" class is absent from the main element.
                if (this.isCollapsed)
                    this.RemoveClass(CLASS_OPEN);
                else
                    this.AddClass(CLASS_OPEN);
            }
        }
        /// <summary>
        /// True only after OnPopulate or the add button has moved the infos into child rows.
        /// </summary>
        internal bool IsMultipleConnectionsMode => this.ConnectionInfo == null && this.subControllers.Count > 0;

        public bool IsExcludedFromAllCollection
        {
            get => this.isExcludedFromAllCollection;
            internal set
            {
                this.isExcludedFromAllCollection = value;
                // Both exclusion setters use the same rule: the row is visible only when it is
                // excluded neither from the whole list nor by the search.
                this.Visible = !this.isExcludedFromAllCollection && !this.IsExcludedBySearching;
            }
        }
        public bool IsExcludedBySearching
        {
            get => this.isExcludedBySearching;
            internal set
            {
                this.isExcludedBySearching = value;
                this.Visible = !this.IsExcludedFromAllCollection && !this.IsExcludedBySearching;
            }
        }

        private readonly List<ConnectionInfo> connectionsInfo;
        private readonly List<ConnectionViewController> subControllers;
        private readonly ButtonViewController buttonCollapser;
        private readonly ButtonViewController buttonAddSubConnection;
        private readonly string containerId;
        private readonly string subConnectionsContainerId;

        protected readonly string connectionGroup;
        private readonly string vendorName;
        private readonly string namePrefix;
        private bool isCollapsed;
        private bool isExcludedFromAllCollection;
        private bool isExcludedBySearching;

        /// <summary>
        /// The base gets a null ConnectionInfo; OnPopulate sets it later, and only when the list
        /// has exactly one entry.
        /// </summary>
        public GroupConnectionViewController(
            IHtmlBindable bindedObject,
            List<ConnectionInfo> connectionsInfo,
            Action<ConnectionInfo> setCurrentConnectionInfoDelegate,
            Action favoriteChangedCallback,
            string parentId = null)
            : base(bindedObject, null, "connection", parentId, setCurrentConnectionInfoDelegate, favoriteChangedCallback)
        {
            this.containerId = base.ElementId + ":container";
            this.subConnectionsContainerId = base.ElementId + ":subconnections";
            // The caller's list is kept, not copied, so Dispose emptying it also empties the
            // caller's list.
            this.connectionsInfo = connectionsInfo;

            this.buttonCollapser = new ButtonViewController(base.BindedObject, $"{base.ElementId}:collapser");
            this.buttonAddSubConnection = new ButtonViewController(base.BindedObject, $"{base.ElementId}:add_sub");

            this.subControllers = new List<ConnectionViewController>();

            // First() throws on an empty list, so at least one info is required. Group and vendor
            // are taken from that first entry.
            var ci = connectionsInfo.First();
            this.connectionGroup = ci.Group;
            this.vendorName = ci.VendorName;
            this.namePrefix = $"{this.connectionGroup} {NAME_SEPARATOR}";
        }

        public ConnectionViewController FindController(ConnectionInfo connectionInfo)
        {
            if (connectionInfo == null)
                return null;

            // The group itself is checked first, so in single mode it returns itself for its own
            // info; RemoveSubConnection relies on that to refuse.
            var searchingUnits = new List<ConnectionViewController>(this.subControllers);
            searchingUnits.Insert(0, this);

            foreach (var item in searchingUnits)
                if (connectionInfo.Equals(item.ConnectionInfo))
                    return item;

            return null;
        }

        public ConnectionInfo[] GetSubConnectionInfos() => this.connectionsInfo.ToArray() ?? new ConnectionInfo[0];

        protected override void OnInitialize()
        {
            base.OnInitialize();

            this.buttonCollapser.Initialize();
            this.buttonCollapser.Click += this.ButtonCollapser_Click;

            this.buttonAddSubConnection.Initialize();
            this.buttonAddSubConnection.Click += this.ButtonAddSubConnection_Click;

            Core.Instance.Connections.ConnectionInfoRemoved += this.Connections_ConnectionInfoRemoved;
        }

        protected override void OnPopulate()
        {
            // This must run before base.OnPopulate, which looks up the connection and draws from
            // ConnectionInfo. With more than one info, ConnectionInfo stays null.
            if (this.connectionsInfo.Count > 1)
            {
                foreach (var item in this.connectionsInfo)
                    this.AddSubConnection(item);
            }
            else
            {
                this.ConnectionInfo = this.connectionsInfo.FirstOrDefault();
            }

            base.OnPopulate();
            // Rows start collapsed, whatever the mode.
            this.IsCollapsed = true;

            this.buttonCollapser.Populate();

            this.buttonAddSubConnection.Populate();
            // The add button shows only if at least one info in the group allows custom
            // connections.
            this.buttonAddSubConnection.Visible = this.connectionsInfo.Any(ci => ci.AllowCreateCustomConnections);

            this.PopulateNode();
        }

        protected override void UpdateVisibility()
        {
            // An excluded row that is still visible is hidden, and the method returns before the
            // base update and the favourite redraw.
            if (this.Visible)
                if (this.IsExcludedFromAllCollection || this.IsExcludedBySearching)
                {
                    this.Visible = false;
                    return;
                }

            base.UpdateVisibility();
            this.UpdateFavoriteButtonState();
        }

        public override void Dispose()
        {
            Core.Instance.Connections.ConnectionInfoRemoved -= this.Connections_ConnectionInfoRemoved;

            // Child rows hold their own Core subscriptions, so each is disposed here along with
            // the group.
            foreach (var item in this.subControllers)
                item.Dispose();

            this.subControllers.Clear();
            this.connectionsInfo.Clear();

            base.Dispose();
        }

        /// <summary>
        /// Follows the same suffix rule as the base, but tests the group name, because in multiple
        /// mode there is no ConnectionInfo name.
        /// </summary>
        protected override void UpdateName()
        {
            if (this.connectionGroup == "Lorbeza")
            {
                this.Name = this.connectionGroup + " (Welteno)";
                return;
            }
            if (this.connectionGroup == "ZenvoMex")
            {
                this.Name = this.connectionGroup + " (Welteno)";
                return;
            }
            this.Name = this.connectionGroup;
        }

        protected override void OnClick(string elementId, object args)
        {
            if (this.IsMultipleConnectionsMode)
                this.IsCollapsed = !this.IsCollapsed;
            else
                base.OnClick(elementId, args);
        }

        /// <summary>
        /// Left empty so group rows show no Rename or Delete menu.
        /// </summary>
        protected override void OnContextMenu(string elementId, object args) { }

        #region Utils
        private void PopulateNode()
        {
            // The "subs" class marks multiple mode; the status and favourite are redrawn because
            // ConnectionInfo may just have changed.
            if (this.IsMultipleConnectionsMode)
                this.AddClass(CLASS_SUBS);
            else
                this.RemoveClass(CLASS_SUBS);

            this.UpdateConnectionState();
            this.UpdateFavoriteButtonState();
        }
        #endregion

        #region Handlers
        private void ButtonCollapser_Click(object sender, EventArgs e) => this.IsCollapsed = !this.IsCollapsed;

        private void ButtonAddSubConnection_Click(object sender, EventArgs e)
        {
            // The first press in single mode moves the group's own info into a first child row.
            // That child's name then counts when the new name is generated below.
            if (this.subControllers.Count == 0)
            {
                //Add parent connection as a first subconnection
                this.AddSubConnection(this.ConnectionInfo);
                //Null parent connection because now the group control is in multiple connection mode
                this.ConnectionInfo = null;
                this.Selected = false;
                this.PopulateNode();
            }

            // The new info is registered with Core before its child row is added, and it is shown
            // expanded and selected.
            var customConnection = Core.Instance.Connections.CreateCustomConnectionInfo(this.GenerateConnectionName(), this.vendorName, this.connectionGroup);
            Core.Instance.Connections.AddConnectionInfo(customConnection);
            this.AddSubConnection(customConnection);

            this.IsCollapsed = false;
            this.subControllers.Last().Select();
        }

        private void Connections_ConnectionInfoRemoved(ConnectionInfo connectionInfo)
        {
            if (this.connectionGroup != connectionInfo.Group)
                return;

            //Remove subconnection from UI
            var removedSubConnectionIndex = this.RemoveSubConnection(connectionInfo);

            //Return to single connection mode if one subconnection remains
            if (this.subControllers.Count == 1)
            {
                // The last child's info moves back up to the group, and that child row is removed
                // too, so the count becomes zero.
                connectionInfo = this.subControllers.First().ConnectionInfo;
                this.RemoveSubConnection(connectionInfo);
                this.ConnectionInfo = connectionInfo;
                this.PopulateNode();
                this.Select();
                return;
            }

            if (this.subControllers.Count == 0)
                return;

            // Selects the child before the removed one, or the first. Removing index 2 of four
            // leaves three and selects index 1; an index of -1 also gives 0.
            this.subControllers[Math.Max(removedSubConnectionIndex - 1, 0)].Select();
        }

        #endregion

        #region Sub connections manipulation

        private void AddSubConnection(ConnectionInfo connectionInfo)
        {
            if (connectionInfo == null)
                return;

            Action<ConnectionInfo> callback = this.setCurrentConnectionInfoDelegate;
            // Each child is a plain connection row in the "subconnection" template and shares the
            // group's selection and favourite callbacks.
            var subController = new ConnectionViewController(base.BindedObject, connectionInfo, "subconnection", this.subConnectionsContainerId, callback, this.favoriteChangedCallback);

            // It is initialised and populated before being listed, so its events and drawing are
            // ready once it can be found.
            subController.Initialize();
            subController.Populate();
            this.subControllers.Add(subController);
        }

        /// <returns>index of removed subconnection</returns>
        private int RemoveSubConnection(ConnectionInfo connectionInfo)
        {
            var index = -1;
            var subController = this.FindController(connectionInfo);

            if (subController == null || subController == this)
                return index;

            index = this.subControllers.IndexOf(subController);
            this.subControllers.Remove(subController);

            // Dispose drops the child's event hooks, and Remove deletes its element from the page.
            subController.Dispose();
            subController.Remove();
            return index;
        }

        private string GenerateConnectionName()
        {
            var existsNumbers = new List<int>();
            // Takes every child name that contains the prefix, cuts off the prefix length and
            // keeps the rest if it parses as an integer.
            this.subControllers
                .Where(c => c.ConnectionInfo.Name.Contains(this.namePrefix))
                .Select(c => c.ConnectionInfo.Name.Substring(this.namePrefix.Length))
                .ToList()
                .ForEach(s => { if (int.TryParse(s, out int v)) existsNumbers.Add(v); });
            existsNumbers.Sort();

            var free = 1;
            // Finds the lowest free number by walking the sorted list. For [1, 2, 4], free goes 1
            // to 2 to 3, stops at 4, and the name ends in 3.
            for (int i = 0; i < existsNumbers.Count; i++)
            {
                if (existsNumbers[i] != free)
                    break;
                free++;
            }

            return $"{this.namePrefix}{free}";
        }
        #endregion
    }
}
