/*
 * Builds a checkable menu of the currently connected connections, narrowed by an optional
 * blacklist or whitelist of connection types and ids, and reports which connections the user
 * picked. OnInitialize creates the check-state dictionary, so it must run before OnPopulate.
 * OnPopulate rebuilds the menu from live connections and carries earlier check states over by id.
 * Checking items and clearing the filter update that dictionary and raise OnFiltrationChanged, and
 * UpdateFilterStatus turns the dictionary into the button caption. SelectedConnections treats a
 * menu with nothing checked as every listed connection being selected.
 */
namespace SymbolsLookupPlugin.ViewControllers
{
	using System;
	using System.Collections.Generic;
	using System.Linq;
	using TradingPlatform.BusinessLayer;
	using TradingPlatform.PresentationLayer.Plugins;
	using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

	public class FilterConnectionsButtonViewController : FilterButtonViewController
	{
		/// <summary>
		/// Check state per connection id, holding only the ids listed by the latest populate.
		/// </summary>
		private Dictionary<string, bool> activeConnections;

		public SymbolLookupViewControllerFiltration Filtration { get; set; }

		public IList<Connection> SelectedConnections
		{
			get
			{
				var selectedConnections = new List<Connection>();

				foreach (var conenction in this.activeConnections)
				{
					// With nothing checked every listed connection counts as selected, so an empty
					// filter means all connections rather than none.
					if (conenction.Value || !this.IsFilterApplied)
					{
						// Each id is looked up again in the core, and any entry whose lookup gives
						// null is left out of the result.
						var tmpConnection = Core.Instance.Connections[conenction.Key];
						if (tmpConnection != null)
							selectedConnections.Add(tmpConnection);
					}
				}

				return selectedConnections;
			}
		}

		protected override bool IsFilterApplied => this.activeConnections.Any(x => x.Value);

		public FilterConnectionsButtonViewController(IHtmlBindable bindedObject, string elementId)
			: base(bindedObject, elementId)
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

			var connections = Core.Instance.Connections.All
				.Where(x => x.State == ConnectionState.Connected);

			// The type filter and the id filter are chained, so under Whitelist a connection must
			// match both lists when both are set; a FiltrationType other than Blacklist or
			// Whitelist leaves the list unfiltered.
			if (Filtration != null)
			{
				if (Filtration.ConnectionTypelist != null)
				{
					if (Filtration.FiltrationType == SymbolLookupViewControllerFiltrationType.Blacklist)
					{
						connections = connections.Where(i => !Filtration.ConnectionTypelist.Contains(i.Type));
					}
					else if (Filtration.FiltrationType == SymbolLookupViewControllerFiltrationType.Whitelist)
					{
						connections = connections.Where(i => Filtration.ConnectionTypelist.Contains((i.Type)));
					}
				}

				if (Filtration.ConnectionIds != null)
				{
					if (Filtration.FiltrationType == SymbolLookupViewControllerFiltrationType.Blacklist)
					{
						connections = connections.Where(i => !Filtration.ConnectionIds.Contains(i.Id));
					}
					else if (Filtration.FiltrationType == SymbolLookupViewControllerFiltrationType.Whitelist)
					{
						connections = connections.Where(i => Filtration.ConnectionIds.Contains(i.Id));
					}
				}
			}

			var connectionsArr = connections.ToArray();

			// The button is shown only when there is a choice to make, that is, at least two
			// matching connections.
			this.Visible = connectionsArr.Count() > 1;

			var menuItems = new List<TableStringFilterMenuItem>();
			var activeConnectionsNew = new Dictionary<string, bool>();

			foreach (var conenction in connectionsArr)
			{
				// Connections seen before keep their check state and new ones start unchecked; ids
				// that are no longer listed drop out when the dictionary is replaced below.
				if (!this.activeConnections.TryGetValue(conenction.Id, out var isChecked))
					isChecked = false;

				activeConnectionsNew[conenction.Id] = isChecked;

				menuItems.Add(new TableStringFilterMenuItem
				{
					Key = conenction.Name,
					IsChecked = isChecked,
					Tag = conenction.Id,
				});
			}

			this.activeConnections = activeConnectionsNew;

			this.filterMenu.Items = menuItems;
			this.filterMenu.ColumnName = loc.key("Connection");

			this.UpdateFilterStatus();
		}

		protected override void OnItemCheckedChanged(TableStringFilterMenuItem menuItem)
		{
			base.OnItemCheckedChanged(menuItem);

			if (menuItem.Tag is string id)
			{
				this.activeConnections[id] = menuItem.IsChecked;
			}
			else
			{
				// A tag that is not a string id applies its check state to every connection.
				foreach (var key in this.activeConnections.Keys)
				{
					this.activeConnections[key] = menuItem.IsChecked;
				}
			}

			this.OnFiltrationChanged();
		}

		protected override void OnClearFilter()
		{
			base.OnClearFilter();

			// The keys are copied first, so the loop writes values without enumerating the
			// dictionary it changes.
			var allKeys = this.activeConnections.Keys.ToList();

			foreach (var key in allKeys) 
				this.activeConnections[key] = false;

			this.OnFiltrationChanged();

			// Repopulating refreshes the menu items and the caption so that the cleared state
			// shows.
			this.Populate();
		}

		public override void UpdateFilterStatus()
		{
			// Example: three connections with one checked give Connections 1/3, while none checked
			// or all three checked give All Connections.
			var storedMenuItemsCount = this.IsFilterApplied
				? this.activeConnections.Where(x => x.Value).Count()
				: this.activeConnections.Count;

			var totalMenuItemsCount = this.activeConnections.Count;

			var text = storedMenuItemsCount == totalMenuItemsCount
				? loc._("All Connections")
				: string.Format(loc._("Connections {0}/{1}"), storedMenuItemsCount, totalMenuItemsCount);

			this.BindedObject.UpdateHtml(this.ValueId, HtmlAction.Text, text);
		}
	}
}
