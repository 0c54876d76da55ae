/*
 * Drives a filter button that lets the user choose which connected connections a lookup shows.
 * OnPopulate starts from the connected connections, narrows them with the optional Filtration
 * settings, and rebuilds the id-to-checked dictionary while keeping earlier checks for ids that
 * are still listed. It then pushes the menu items and the status text. Checkbox and clear events
 * update that dictionary and raise OnFiltrationChanged, and SelectedConnections reads it back,
 * treating "nothing checked" as "everything selected". OnInitialize must run first because it
 * creates the dictionary every other member reads.
 */
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace AccountsLookupPlugin.ViewControllers
{
    public class FilterConnectionsButtonViewController : FilterButtonViewController
    {
        public AccountLookupViewControllerFiltration Filtration { get; set; }

        /// <summary>
        /// When no item is checked, every known id is returned; otherwise only the checked ones
        /// are. Ids that no longer resolve through Core.Instance.Connections are skipped. For
        /// example, {A:false, B:true} gives [B], and {A:false, B:false} gives [A, B].
        /// </summary>
        public IList<Connection> SelectedConnections
        {
            get
            {
                var result = new List<Connection>();
                foreach (var item in this.activeConnections)
                {
                    if (item.Value || !this.IsFilterApplied)
                    {
                        var connection = Core.Instance.Connections[item.Key];
                        if (connection != null)
                            result.Add(connection);
                    }
                }
                return result;
            }
        }

        /// <summary>
        /// The filter counts as applied only when at least one connection is checked, so an empty
        /// dictionary counts as not applied.
        /// </summary>
        protected override bool IsFilterApplied => this.activeConnections.Any(x => x.Value);

        /// <summary>
        /// Keys are connection ids and values say whether the user checked that connection; it is
        /// replaced on every populate.
        /// </summary>
        private Dictionary<string, bool> activeConnections;

        public FilterConnectionsButtonViewController(IHtmlBindable bindedObject, string elementId): base(bindedObject, elementId)
        {
        }

        protected override void OnInitialize()
        {
            base.OnInitialize();

            this.activeConnections = new Dictionary<string, bool>(); 
        }

        protected override void OnPopulate()
        {
            base.OnPopulate();

            var connections = Core.Instance.Connections.All.Where(x => x.State == ConnectionState.Connected);

            // Both criteria lists share one FiltrationType: Ignore drops the listed types or ids
            // and Filter keeps only them. Any other type leaves the list unfiltered, and a null
            // list skips that criterion.
            if (this.Filtration != null)
            {
                if (this.Filtration.ConnectionTypelist != null)
                {
                    if (this.Filtration.FiltrationType == AccountLookupViewControllerFiltrationType.Ignore)
                    {
                        connections = connections.Where(i => !this.Filtration.ConnectionTypelist.Contains(i.Type));
                    }
                    else if (this.Filtration.FiltrationType == AccountLookupViewControllerFiltrationType.Filter)
                    {
                        connections = connections.Where(i => this.Filtration.ConnectionTypelist.Contains(i.Type));
                    }
                }

                if (this.Filtration.ConnectionIds != null)
                {
                    if (this.Filtration.FiltrationType == AccountLookupViewControllerFiltrationType.Ignore)
                    {
                        connections = connections.Where(i => !this.Filtration.ConnectionIds.Contains(i.Id));
                    }
                    else if (this.Filtration.FiltrationType == AccountLookupViewControllerFiltrationType.Filter)
                    {
                        connections = connections.Where(i => this.Filtration.ConnectionIds.Contains(i.Id));
                    }
                }
            }

            // Materialised once so the deferred Where chain is evaluated a single time for both
            // the visibility check and the loop.
            var connectionsArray = connections.ToArray();

            // The button is hidden when zero or one connection qualifies, since there is nothing
            // to choose between.
            this.Visible = connectionsArray.Count() > 1;

            var menuItems = new List<TableStringFilterMenuItem>();
            // A fresh dictionary drops ids of connections no longer listed, while TryGetValue
            // carries over existing check states; newly listed connections start unchecked.
            var updatedConnections = new Dictionary<string, bool>();
            foreach (var item in connectionsArray)
            {
                if (!this.activeConnections.TryGetValue(item.Id, out var value))
                    value = false;

                updatedConnections[item.Id] = value;

                // The id goes in Tag so OnItemCheckedChanged can map the item back to a dictionary
                // key, while Key holds the displayed name.
                menuItems.Add(new TableStringFilterMenuItem() { Key = item.Name, IsChecked = value, Tag = item.Id });
            }
            this.activeConnections = updatedConnections;

            this.filterMenu.Items = menuItems;
            this.filterMenu.ColumnName = loc.key("Connection");

            this.UpdateFilterStatus();
        }

        protected override void OnItemCheckedChanged(TableStringFilterMenuItem menuItem)
        {
            base.OnItemCheckedChanged(menuItem);


            // A menu item without a string Tag is treated as a toggle-all entry, and its checked
            // state is copied to every known connection.
            var connectionId = menuItem.Tag as string;
            if (connectionId != null)
            {
                this.activeConnections[connectionId] = menuItem.IsChecked;
            }
            else
            {
                foreach (var item in this.activeConnections.Keys.ToList())
                {
                    this.activeConnections[item] = menuItem.IsChecked;
                }
            }

            this.OnFiltrationChanged();
        }

        protected override void OnClearFilter()
        {
            base.OnClearFilter();
            foreach (var item in this.activeConnections.Keys.ToList())
            {
                this.activeConnections[item] = false;
            }

            this.OnFiltrationChanged();

            // Repopulating after OnFiltrationChanged rebuilds the menu so every checkbox shows as
            // cleared.
            this.Populate();
        }

        /// <summary>
        /// With nothing checked, the selected count equals the total, so the text is "All
        /// Connections", as it also is when everything is checked or the dictionary is empty (0 ==
        /// 0). With 2 of 5 checked it reads "Connections 2/5".
        /// </summary>
        public override void UpdateFilterStatus()
        {
            var selectedConnectionsCount = this.IsFilterApplied ? this.activeConnections.Where(x => x.Value).Count() : this.activeConnections.Count;
            var totalCount = this.activeConnections.Count;

            var text = selectedConnectionsCount == totalCount ? 
                loc._("All Connections") : 
                string.Format(loc._("Connections {0}/{1}"), selectedConnectionsCount, totalCount);

            this.BindedObject.UpdateHtml(this.ValueId, HtmlAction.InnerHTML, text);
        }
    }
}
