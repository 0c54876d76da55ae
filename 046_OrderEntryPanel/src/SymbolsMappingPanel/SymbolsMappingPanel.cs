/*
 * Shows every symbol map held by Core.Instance.SymbolsMapping as a table, one row per map, and
 * lets the user add, open, toggle and delete maps. Initialize builds the toolbar buttons, the
 * context menu, the table event handlers and the store subscriptions. Populate then fills the
 * table from AllMaps, and the MapAdded and MapDeleted handlers keep the rows in step, so rows
 * follow the mapping store instead of being edited directly. Adding goes through a symbol lookup
 * window whose callback opens either the single-map settings screen or the auto-mapping screen.
 * Every delete path asks for confirmation and then calls the store on a background task; Dispose
 * drops the store subscriptions.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using Point = System.Drawing.Point;
using static TradingPlatform.PresentationLayer.Plugins.Resources;
using TradingPlatform.PresentationLayer.Renderers.Table;
using TradingPlatform.PresentationLayer.Renderers.Toolbar;
using TradingPlatform.PresentationLayer.Plugins.Services.Linking;
using TradingPlatform.PresentationLayer.Plugins.Services;
using TradingPlatform.PresentationLayer.Plugins.Services.Linking.EventArgs;

namespace SymbolsMappingPanel
{
	public sealed class SymbolsMappingPanel : TablePlugin, ILinkable
	{
		/// <summary>
		/// Plugin names of the screen for editing one map and of the screen for mapping several
		/// symbols at once; the first is also what the registered OpenPluginService always resolves
		/// to.
		/// </summary>
		internal const string MAPPING_SETTINGS_SCREEN = "SymbolMappingSettingsScreen";
		internal const string AUTO_MAPPING_SETTINGS_SCREEN = "SymbolMappingAutoScreen";
		private TradingPlatform.PresentationLayer.Renderers.Toolbar.ToolBarRenderer toolBarRenderer;
		private TradingPlatform.PresentationLayer.Renderers.Toolbar.ToolBarRendererButtonItem addSymbolsButton;
		private TradingPlatform.PresentationLayer.Renderers.Toolbar.ToolBarRendererButtonItem deleteAllButton;
		/// <summary>
		/// Built once in Initialize and passed to every lookup window, so the lookup includes only
		/// symbols of type Mapping.
		/// </summary>
		private SymbolLookupViewControllerFiltration symbollookupFiltration;


		public static PluginInfo GetInfo()
		{
			return new PluginInfo
			{
				Name = "SymbolsMapping",
				Title = loc.key("Symbols mapping"),
				Group = PluginGroup.MiscellaneousPanels,
				ShortName = "SMp",
				SortIndex = 20,
				HelpURL = "https://help.mitano.com/miscellaneous-panels/symbol-mapping-manager",
				WindowParameters = new NativeWindowParameters(NativeWindowParameters.Panel)
				{
					BrowserUsageType = TradingPlatform.PresentationLayer.Plugins.BrowserUsageType.Minimal
				},
				CustomProperties = new Dictionary<string, object>()
				{
					{"ALLOW_MANUAL_CREATION",true}
				}
			};
		}

		protected override TradingPlatform.PresentationLayer.Renderers.Toolbar.ToolBarRenderer TopToolBar => this.toolBarRenderer;

		/// <summary>
		/// A new item wrapping a null map is created on every read of this property.
		/// </summary>
		protected override TableItem AssociatedTableItem => new SymbolMapTableItem(null);

		public override Symbol CurrentSymbol
		{
			// Re-resolves the first selected row's symbol through Core.Instance.GetSymbol; any
			// exception there is swallowed and the base symbol is returned, as it also is when the
			// table is not built yet or nothing is selected.
			get
			{
				if (this.table is not null && this.table.SelectedItems.Count > 0)
				{
					try
					{
						return Core.Instance.GetSymbol(this.table.SelectedItems[0].CurrentSymbol.CreateInfo());
					}
					catch (Exception) { }
				}
				return base.CurrentSymbol;
			}
			// Null is ignored; otherwise the selection is cleared first, so a symbol that no map
			// trades through leaves nothing selected. A match compares each map's TradableSymbol
			// with the value, and the first matching row is selected and scrolled into view.
			set
			{
				if (value is null)
					return;

				this.table.ClearSelection();

				SymbolMapTableItem mapTableItem = this.table.GetTableItems<SymbolMapTableItem>(i => Equals(i.Map.TradableSymbol, value))?.FirstOrDefault();
				if (mapTableItem == null)
					return;

				TableRow rowToMakeVisible = this.table.SelectRow(mapTableItem.ItemId);
				if (rowToMakeVisible == null)
					return;

				this.table.EnsureVisibleRow(rowToMakeVisible);
			}
		}

		public override void Initialize()
		{
			base.Initialize();

			this.addSymbolsButton = new ToolBarRendererButtonItem
			{
				ContentType = ToolBarRendererButtonItemContentType.Text,
				Font = Resources.Fonts.UbuntuBold10,
				Padding = 5,
				Height = 20,
				TextCorrectionY = -2
			};
			this.addSymbolsButton.OnMouseClick += this.AddSymbolsButton_OnMouseClick;

			this.deleteAllButton = new ToolBarRendererButtonItem
			{
				ContentType = ToolBarRendererButtonItemContentType.Text,
				Font = Resources.Fonts.UbuntuBold10,
				Padding = 5,
				Height = 20,
				TextCorrectionY = -2,
			};
			this.deleteAllButton.OnMouseClick += this.DeleteAllButton_OnMouseClick;

			this.toolBarRenderer = new ToolBarRenderer(this.Window);
			this.toolBarRenderer.Initialize();
			this.toolBarRenderer.Padding = new NativeThickness(3, 5, 0, 0);
			this.toolBarRenderer.AddItem(this.addSymbolsButton);
			this.toolBarRenderer.AddItem(this.deleteAllButton);


			// These handlers keep rows in step with the store and are removed again in Dispose.
			Core.Instance.SymbolsMapping.MapAdded += SymbolsMapping_MapAdded;
			Core.Instance.SymbolsMapping.MapDeleted += SymbolsMapping_MapDeleted;

			this.table.AfterButtonItem += Table_AfterButtonItem;
			this.table.AfterEditItem += TableOnAfterEditItem;
			this.table.DeletePressed += Table_DeletePressed;
			// Appends rows, so maps arriving later through MapAdded appear below those added by
			// Populate.
			this.table.AddToEnd = true;

			this.symbollookupFiltration = new SymbolLookupViewControllerFiltration()
			{
				FiltrationType = SymbolLookupViewControllerFiltrationType.Include,
				SymbolTypelist = [SymbolType.Mapping]
			};

			this.table.ContextMenuItems.Add(new TradingPlatform.PresentationLayer.Plugins.NativeMenuItem()
			{
				Text = loc._("Add symbols"),
				Action = this.AddSymbolsMenuItemClick,
				ClickType = NativeMenuClickType.Default
			});
			this.table.ContextMenuItems.Add(new TradingPlatform.PresentationLayer.Plugins.NativeMenuItem()
			{
				Text = loc._("Delete selected"),
				Action = this.DeleteSelectedMenuItemClick,
				ClickType = NativeMenuClickType.Default
			});
			this.table.ContextMenuItems.Add(new TradingPlatform.PresentationLayer.Plugins.NativeMenuItem()
			{
				Text = loc._("Delete all"),
				Action = this.DeleteAllMenuItemClick,
				ClickType = NativeMenuClickType.Default
			});

			// The table is the source of linked symbols, and any request to open a plugin resolves
			// to the mapping settings screen whatever the input.
			this.RegisterService<LinkingPluginService>()
				.UseTableAsSource();

			this.RegisterService<OpenPluginService>(s => s.PluginNameProvider = _ => MAPPING_SETTINGS_SCREEN);
		}


		public override void Populate(PluginParameters args = null)
		{
			base.Populate(args);

			var maps = Core.Instance.SymbolsMapping.AllMaps;

			// Only maps that exist at this point are added here; later ones arrive through
			// SymbolsMapping_MapAdded.
			foreach (var map in maps)
			{
				this.AddTableItem(map);
			}

			this.UpdateDeleteAllEnability();
		}

		public override void Localize()
		{
			// Captions are upper-cased, while tooltips keep the localized case.
			this.addSymbolsButton.Text = loc._("Add symbol(s)").ToUpper();
			this.addSymbolsButton.Tooltip = loc._("Add symbol(s)");

			this.deleteAllButton.Text = loc._("Delete all").ToUpper();
			this.deleteAllButton.Tooltip = loc._("Delete all maps");

			base.Localize();
		}

		public override void Dispose()
		{
			Core.Instance.SymbolsMapping.MapAdded -= SymbolsMapping_MapAdded;
			Core.Instance.SymbolsMapping.MapDeleted -= SymbolsMapping_MapDeleted;

			if (this.toolBarRenderer != null)
			{
				this.toolBarRenderer.Dispose();
				this.toolBarRenderer = null;
			}

			base.Dispose();
		}


		protected override void OnLayoutUpdated()
		{
			base.OnLayoutUpdated();

			if (this.table != null)
			{
				// The table is pushed down by 30 pixels while the toolbar is shown, matching the
				// toolbar's fixed 30-pixel height at the top, so the two do not overlap.
				this.table.Layout.Margin = this.NonClientMargin.AddTop(this.ShowToolBar ? 30 : 0);
			}
			if (this.toolBarRenderer != null)
			{
				this.toolBarRenderer.Layout.Margin = this.NonClientMargin;
				this.toolBarRenderer.Layout.VerticalAlignment = NativeVerticalAlignment.Top;
				this.toolBarRenderer.Layout.Height = 30;
			}
		}


		private void AddSymbolsButton_OnMouseClick(ToolBarRendererBaseItem renderer)
		{
			this.ShowSymbolsLookup();
		}
		private void AddSymbolsMenuItemClick(TradingPlatform.PresentationLayer.Plugins.NativeMenuItem item)
		{
			this.ShowSymbolsLookup();
		}

		private void DeleteSelectedMenuItemClick(TradingPlatform.PresentationLayer.Plugins.NativeMenuItem item)
		{
			this.DeleteSelectedMaps();
		}

		private void DeleteAllButton_OnMouseClick(ToolBarRendererBaseItem renderer)
		{
			DeleteAllMaps();
		}
		private void DeleteAllMenuItemClick(TradingPlatform.PresentationLayer.Plugins.NativeMenuItem item)
		{
			DeleteAllMaps();
		}

		/// <summary>
		/// Both store handlers re-check the Delete all button, since each can take the row count
		/// across zero.
		/// </summary>
		private void SymbolsMapping_MapAdded(object sender, SymbolsMappingEventArgs e)
		{
			this.AddTableItem(e.SymbolMap);
			this.UpdateDeleteAllEnability();
		}

		private void SymbolsMapping_MapDeleted(object sender, SymbolsMappingEventArgs e)
		{
			this.table.RemoveItem(e.SymbolMap.UniqueId);
			this.UpdateDeleteAllEnability();
		}

		/// <summary>
		/// The column indexes must match the button cells set up in AddTableItem: 5 opens the
		/// settings screen for the row's map, 6 asks for confirmation and deletes the map on a
		/// background task. The row itself goes away only when the store raises MapDeleted.
		/// </summary>
		private void Table_AfterButtonItem(TableItem item, int index)
		{
			if (item is not SymbolMapTableItem mapTableItem)
				return;

			switch (index)
			{
				case 5: // Settings
					Application.Instance.SendCommand(new ApplicationCommandOpenPlugin()
					{
						Name = MAPPING_SETTINGS_SCREEN,
						Parameters = new PluginParameters("PARAMETER", mapTableItem.Map)
					});
					break;

				case 6: // Deleting
					MessageBoxParameters messageBoxParameters = new MessageBoxParameters()
					{
						Message = loc._("Are you sure you want to delete symbol map?"),
						Buttons = MessageBoxButton.OKCancel,
						Callback = (result) =>
						{
							if (result == MessageBoxResult.OK)
							{
								Task.Factory.StartNew(() =>
								{
									Core.Instance.SymbolsMapping.DeleteSymbolMap(mapTableItem.Map.Id);
								});
							}
						}
					};
					Application.Instance.Notifications.ShowMessageBox(messageBoxParameters);
					break;
			}
		}

		/// <summary>
		/// Only column 4, the tumbler set up in AddTableItem, is handled. The update flips the
		/// map's current IsActive rather than reading the edited value, and copies the other
		/// settings from the map.
		/// </summary>
		private void TableOnAfterEditItem(object sender, TableItem item, int index, object value, int comboindex)
		{
			if (item is not SymbolMapTableItem mapTableItem || mapTableItem.Map is null)
				return;

			SymbolMap map = mapTableItem.Map;

			switch (index)
			{
				case 4: // Is active
					Core.Instance.SymbolsMapping.UpdateSymbolMap(map.Id, new SymbolMappingParameters(map) { IsActive = !map.IsActive });
					break;
			}
		}

		private void Table_DeletePressed()
		{
			this.DeleteSelectedMaps();
		}

		private void ShowSymbolsLookup()
		{
			// Runs on the window's thread. The lookup is centred horizontally on the panel and
			// placed 205 pixels above its vertical centre, never above its top plus 55. For bounds
			// Left 100, Top 50, Width 800, Height 600: x = 100 + 400 = 500, y = 50 + 300 - 205 =
			// 145, minimum Y = 105.
			this.Window.InvokeAsync(() =>
			{
				var parentRectangle = this.Window.Bounds;
				Point position = new Point
				(
					x: parentRectangle.Left + parentRectangle.Width / 2,
					y: parentRectangle.Top + parentRectangle.Height / 2 - 205
				);

				Application.Instance.SendCommand(new ApplicationCommandOpenPlugin()
				{
					Name = "SymbolsLookupPlugin",
					Parameters = new PluginParameters()
					.Add("CALLBACK", new Action<IList<Symbol>>(this.ProcessSymbols))
					.Add("WINDOW_POSITION_TYPE", NativeWindowDefaultPositionType.SpecifiedPosition)
					.Add("POSITION", position)
					.Add("LIMIT_MIN_Y", parentRectangle.Y + 55)
					.Add("SearchRequest", String.Empty)
					.Add("SelectionMode", SelectionMode.MultipleWithButtonSelectAll)
					.Add("Filtration", this.symbollookupFiltration)
				});
				return true;
			});

		}

		/// <summary>
		/// Empty selection shows no dialog. After OK, each selected row's ItemId is passed to the
		/// store on a background task. A failure is logged and the loop goes on to the next item,
		/// so one bad map does not stop the rest. The dialog text includes the selection count.
		/// </summary>
		private void DeleteSelectedMaps()
		{
			var selectedTableItems = this.table.SelectedItems;
			if (selectedTableItems == null || selectedTableItems.Count == 0)
				return;

			MessageBoxParameters messageBoxParameters = new MessageBoxParameters()
			{
				Message = loc._($"Are you sure you want to delete selected ({selectedTableItems.Count}) symbol maps?"),
				Buttons = MessageBoxButton.OKCancel,
				Callback = (result) =>
				{
					if (result == MessageBoxResult.OK)
					{
						Task.Factory.StartNew(() =>
						{
							foreach (TableItem item in selectedTableItems)
							{
								try
								{
									Core.Instance.SymbolsMapping.DeleteSymbolMap(item.ItemId);
								}
								catch (Exception ex)
								{
									Core.Instance.Loggers.Log(ex, "Symbol map deleting", LoggingLevel.Error);
								}
							}
						});
					}
				}
			};
			Application.Instance.Notifications.ShowMessageBox(messageBoxParameters);
		}

		/// <summary>
		/// Uses no instance state, so it is static; the store's DeleteAllMaps runs on a background
		/// task only after OK.
		/// </summary>
		private static void DeleteAllMaps()
		{
			var messageBoxParameters = new MessageBoxParameters()
			{
				Message = loc._($"Are you sure you want to delete all symbol maps?"),
				Buttons = MessageBoxButton.OKCancel,
				Callback = (result) =>
				{
					if (result == MessageBoxResult.OK)
					{
						Task.Factory.StartNew(() => Core.Instance.SymbolsMapping.DeleteAllMaps());
					}
				}
			};

			Application.Instance.Notifications.ShowMessageBox(messageBoxParameters);
		}

		/// <summary>
		/// No symbols does nothing. Exactly one opens the settings screen with that symbol under
		/// "SYMBOL". Two or more open the auto-mapping screen with the whole list under the same
		/// key.
		/// </summary>
		private void ProcessSymbols(IList<Symbol> symbols)
		{
			if (symbols == null || symbols.Count == 0)
				return;

			if (symbols.Count == 1)
			{
				Application.Instance.SendCommand(new ApplicationCommandOpenPlugin()
				{
					Name = MAPPING_SETTINGS_SCREEN,
					Parameters = new PluginParameters("SYMBOL", symbols.First())
				});
			}
			else
			{
				Application.Instance.SendCommand(new ApplicationCommandOpenPlugin()
				{
					Name = AUTO_MAPPING_SETTINGS_SCREEN,
					Parameters = new PluginParameters("SYMBOL", symbols)
				});
			}
		}

		private void AddTableItem(SymbolMap symbolMap)
		{
			// Columns 4 to 6 are made editable per row: 4 becomes the IsActive tumbler handled in
			// TableOnAfterEditItem, and 5 and 6 become image-only buttons that
			// Table_AfterButtonItem dispatches by index.
			TableRow tableRow = this.table.AddItem(new SymbolMapTableItem(symbolMap));

			tableRow.cells[4].ReadOnly = false;
			tableRow.cells[4].QuickTableEditingInfo = new TableEditingInfo() { ControlType = ControlType.Tumbler };

			tableRow.cells[5].ReadOnly = false;
			tableRow.cells[5].QuickTableEditingInfo = new TableEditingInfo() { OnlyImageForButton = true, ButtonGlyph = "\uE95C", ControlType = ControlType.Button };

			tableRow.cells[6].ReadOnly = false;
			tableRow.cells[6].QuickTableEditingInfo =new TableEditingInfo()
			{ OnlyImageForButton = true, ButtonGlyph = "\uE907", ControlType = ControlType.Button };
		}

		private void UpdateDeleteAllEnability()
		{
			// Enabled only with at least one real row. A null table gives a null count, and null >
			// 0 is false, so the button is disabled.
			this.deleteAllButton.Enabled = this.table?.RealRowsCount > 0;
		}

		public override ConnectionDependency GetConnectionStateDependency()
		{
			return ConnectionDependency.NoDependency;
		}

		/// <summary>
		/// Both ILinkable members forward to the LinkingPluginService registered in Initialize.
		/// </summary>
		public LinkingState LinkingState => this.GetService<LinkingPluginService>().LinkingState;
		public event EventHandler<LinkingEntityEventArgs> LinkingStateChanged
		{
			add => this.GetService<LinkingPluginService>().LinkingStateChanged += value;
			remove => this.GetService<LinkingPluginService>().LinkingStateChanged -= value;
		}
	}
}
