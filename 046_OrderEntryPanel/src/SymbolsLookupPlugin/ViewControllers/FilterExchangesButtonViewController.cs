/*
 * Builds a checkable menu of exchange names by grouping every exchange the core knows by name, and
 * lists only the names offered by the connections that the supplied delegate returns. Selection
 * state is kept per name and survives repopulating, while Allowed and Enabled are recomputed on
 * each populate. OnInitialize must run before OnPopulate because it creates both dictionaries.
 * GetSelectedExchangeIds maps the chosen names back to the exchange ids of one connection.
 */
namespace SymbolsLookupPlugin.ViewControllers
{
	using System;
	using System.Collections.Generic;
	using System.Linq;
	using TradingPlatform.BusinessLayer;
	using TradingPlatform.PresentationLayer.Plugins;
	using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

	public partial class FilterExchangesButtonViewController : FilterButtonViewController
	{
		/// <summary>
		/// Per exchange name: Allowed means the core still has an exchange with that name, Enabled
		/// means an allowed connection offers it, and Selected is its check state.
		/// </summary>
		private Dictionary<string, DependFilterationItem> SelectedExchangesDict;

		/// <summary>
		/// Every exchange in the core grouped by name, so one name can map to exchanges from
		/// several connections.
		/// </summary>
		private Dictionary<string, List<Exchange>> ExchangesMapByName;

		/// <summary>
		/// Called on every populate, so a change in the allowed connections shows up the next time
		/// the menu is rebuilt.
		/// </summary>
		private readonly Func<IEnumerable<Connection>> getAllowedConnections;

		public SymbolLookupViewControllerFiltration Filtration { get; set; }

		protected override bool IsFilterApplied => SelectedExchangesDict.Any(x => x.Value.Allowed && x.Value.Enabled && x.Value.Selected);

		public FilterExchangesButtonViewController(IHtmlBindable bindedObject, string elementId, Func<IEnumerable<Connection>> getAllowedConnections)
			: base(bindedObject, elementId)
		{
			this.getAllowedConnections = getAllowedConnections;
		}

		protected override void OnInitialize()
		{
			base.OnInitialize();

			this.SelectedExchangesDict = new Dictionary<string, DependFilterationItem>();
			this.ExchangesMapByName = new Dictionary<string, List<Exchange>>();
		}

		protected override void OnPopulate()
		{
			base.OnPopulate();
			ExchangesMapByName = Core.Instance.Exchanges.GroupBy(x => x.ExchangeName)
				.ToDictionary(x => x.Key, x => x.ToList());

			var uniqueNamesInSelectedConnections = getAllowedConnections()
				.SelectMany(c => c.BusinessObjects.Exchanges)
				.Select(x => x.ExchangeName)
				.ToArray();

			var allExchangesNames = ExchangesMapByName.Keys;
			// The union keeps names remembered from earlier populates; such names get Allowed set
			// to false instead of being dropped.
			var allExchangesByName = SelectedExchangesDict.Keys.Union(ExchangesMapByName.Keys);
			var menuItems = new List<TableStringFilterMenuItem>();

			foreach (var exchangeName in allExchangesByName)
			{
				if (!SelectedExchangesDict.TryGetValue(exchangeName, out var item))
					SelectedExchangesDict[exchangeName] = item = new DependFilterationItem();

				item.Allowed = allExchangesNames.Contains(exchangeName);
				item.Enabled = uniqueNamesInSelectedConnections.Contains(exchangeName);

				if (item.Allowed && item.Enabled)
				{
					// When a name list is set, it overrides the stored check state on each
					// populate: under Blacklist a listed name starts unchecked, and under any
					// other type only the listed names start checked.
					if (this.Filtration?.ExchangesNames != null)
					{
						item.Selected = Filtration.FiltrationType == SymbolLookupViewControllerFiltrationType.Blacklist
							? !Filtration.ExchangesNames.Contains(exchangeName)
							: Filtration.ExchangesNames.Contains(exchangeName);
					}

					menuItems.Add(new TableStringFilterMenuItem
					{
						Key = exchangeName,
						IsChecked = item.Selected,
					});
				}
			}

			// With one name or none the button is hidden, and the previous menu items and caption
			// are left untouched.
			this.Visible = menuItems.Count > 1;
			if (!this.Visible)
			{
				return;
			}

			// Sorts the items by name using the culture-sensitive string comparison.
			menuItems.Sort((x, y) => x.Key.CompareTo(y.Key));

			this.filterMenu.Items = menuItems;
			this.filterMenu.ColumnName = loc.key("Exchange");

			this.UpdateFilterStatus();
		}

		protected override void OnItemCheckedChanged(TableStringFilterMenuItem menuItem)
		{
			base.OnItemCheckedChanged(menuItem);

			// Items carry the exchange name as their Key, so it indexes the per-name dictionary,
			// where every listed name was added during populate.
			if (menuItem.Key is string key)
			{
				this.SelectedExchangesDict[key].Selected = menuItem.IsChecked;
			}

			this.OnFiltrationChanged();
		}

		protected override void OnClearFilter()
		{
			base.OnClearFilter();

			foreach (var item in this.SelectedExchangesDict.Values)
			{
				item.Selected = false;
			}

			this.OnFiltrationChanged();

			this.Populate();
		}

		public override void UpdateFilterStatus()
		{
			// The total counts every allowed name, whether or not it appears in the menu; with
			// nothing checked the caption reads All Exchanges.
			var totalMenuItemsCount = this.SelectedExchangesDict.Values.Count(x => x.Allowed);

			var storedMenuItemsCount = this.IsFilterApplied
				? this.SelectedExchangesDict.Where(x => x.Value.Selected).Count()
				: totalMenuItemsCount;

			var text = storedMenuItemsCount == totalMenuItemsCount
				? loc._("All Exchanges")
				: string.Format(loc._("Exchanges {0}/{1}"), storedMenuItemsCount, totalMenuItemsCount);

			this.BindedObject.UpdateHtml(this.ValueId, HtmlAction.Text, text);
		}

		public IList<string> GetSelectedExchangeIds(string connectionId)
		{
			// Without any checked name, every exchange of the requested connection is returned.
			if (!this.IsFilterApplied)
			{
				return
					this.ExchangesMapByName.Values.SelectMany(x => x.Where(y => y.ConnectionId == connectionId).Select(y => y.Id)).ToList();
			}

			// Each checked name expands to all exchanges sharing that name, and then only those on
			// the requested connection remain; for example, a name present on two connections
			// yields just the id from the requested one.
			return this.SelectedExchangesDict
				.Where(x => x.Value.Allowed && x.Value.Enabled && x.Value.Selected)
				.Select(x => x.Key).SelectMany(x => this.ExchangesMapByName[x])
				.Where(x => x.ConnectionId == connectionId)
				.Select(x => x.Id).ToList();
		}
	}
}
