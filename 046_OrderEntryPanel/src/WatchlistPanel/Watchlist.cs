/*
 * Implements the watchlist panel, a table plugin whose rows are symbols, with a toolbar, a context
 * menu, three action-button columns, RTD formula copying, alerts, rollover, drag and drop and
 * hotkeys. Symbols enter through AddSymbols: rows are added at once by AddNewTableRow and then
 * filled with data on the taskLoadProcessor queue, where a token from AbortLoadingSymbols can stop
 * pending work. Per-symbol comments live in watchlistAdditionalInfo, which is shared with the row
 * items and saved in Settings together with the symbol list and lock state. Initialize must run
 * before Localize, LockWatchlist or the menus are used, because it creates the toolbar and menu
 * items they dereference.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Text;
using System.Threading;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.CustomActions.Models;
using TradingPlatform.PresentationLayer.Plugins.CustomActions.Expressions.Misc;
using TradingPlatform.PresentationLayer.Plugins.CustomActions.Table;
using TradingPlatform.PresentationLayer.Plugins.Hotkeys;
// using TradingPlatform.PresentationLayer.Plugins.Resources; -- Resources is a class (its members are named through it)
using TradingPlatform.PresentationLayer.Plugins.Services.SymbolsMapping;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using TradingPlatform.PresentationLayer.Plugins.WatchlistPanel;
using TradingPlatform.PresentationLayer.Renderers;
using TradingPlatform.PresentationLayer.Renderers.Table;
using TradingPlatform.PresentationLayer.Renderers.Toolbar;
using Color = System.Drawing.Color;

namespace WatchlistPanel
{
	/// <summary>
	/// WatchList panel
	/// </summary>
	public abstract partial class Watchlist : TablePlugin, ISymbolsMappingDependency, ISymbolListSupportedPlugin, IIndicatorSupportedPlugin
	{
		#region Fields

		/// <summary>
		/// Id assigned columns settings
		/// </summary>
		const string ASSIGNED_COLUMNS = "AssignedColumns";
		/// <summary>
		/// Id assigned label columns settings
		/// </summary>
		const string ASSIGNED_LABEL_COLUMNS = "AssignedLabelColumns";

		/// <summary>
		/// Lock panel
		/// </summary>
		bool locked = false;

		/// <summary>
		/// Watchlist additional info dictionary
		/// </summary>
		Dictionary<string, WatchlistTableItemAdditionalInfo> watchlistAdditionalInfo;

		/// <summary>
		/// RTD formula columns
		/// </summary>
		readonly int[] ColumnsAllowedForRTD;

		#region Actions fields

		/// <summary>
		/// WatchList panel button actions
		/// </summary>
		WatchlistPanelButtonAction[] buttonActions;

		#endregion

		/// <summary>
		/// Processing text
		/// </summary>
		private string processingText;

		/// <summary>
		/// The recalculation counter
		/// </summary>
		int recalculateCounter;

		/// <summary>
		/// Mark as need regroup table
		/// </summary>
		bool needRegroupTable;

		/// <summary>
		/// Cancellation source of the symbols loading
		/// </summary>
		private CancellationTokenSource cancellationSource = new CancellationTokenSource();

		/// <summary>
		/// Processor of the symbols loading tasks
		/// </summary>
		private readonly ActionBufferedProcessor taskLoadProcessor = new ActionBufferedProcessor();

		/// <summary>
		/// Number of async timer ticks between items recalculation
		/// </summary>
		private readonly int recalculatePeriod = (int)(TimeSpan.FromSeconds(3).TotalMilliseconds / 500);

		#region Menu items
		/// <summary>
		/// Add symbols menu item in the context menu
		/// </summary>
		protected NativeMenuItem addSymbols;

		/// <summary>
		/// Remove selected items menu item in the context menu
		/// </summary>
		NativeMenuItem removeSelected;

		/// <summary>
		/// Clear all items menu item in the context menu
		/// </summary>
		NativeMenuItem clearAll;

		/// <summary>
		/// Lock panel menu item in the context menu
		/// </summary>
		protected NativeMenuItem lockPanel;

		/// <summary>
		/// Add alert menu item in the context menu
		/// </summary>
		protected NativeMenuItem addAlert;

		/// <summary>
		/// Add alert menu itemt in the context menu
		/// </summary>
		NativeMenuItem addAlertMenuItem;

		/// <summary>
		/// Add price alert menu item
		/// </summary>
		NativeMenuItem addPriceAlertMenuItem;

		/// <summary>
		/// Add symbol alert menu item
		/// </summary>
		NativeMenuItem addSymbolAlertMenuItem;

		/// <summary>
		/// Add advanced alert menu item
		/// </summary>
		NativeMenuItem addAdvancedAlertMenuItem;

		/// <summary>
		/// Rollover menu item
		/// </summary>
		NativeMenuItem rolloverMenuItem;

		/// <summary>
		/// Copy RTD formula menu item
		/// </summary>
		NativeMenuItem CopyRtdFormulaMenuItem;

		/// <summary>
		/// Copy RTD formula for all rows above select row menu item
		/// </summary>
		NativeMenuItem CopyRtdFormulaAllAboveMenuItem;

		/// <summary>
		/// Copy RTD formula for all rows above select row menu item with headers
		/// </summary>
		NativeMenuItem CopyRtdFormulaAllAboveWithHeadersMenuItem;
		#endregion Menu items

		#region Toolbar items

		/// <summary>
		/// Panel toolbar
		/// </summary>
		ToolBarRenderer toolBarRenderer;

		/// <summary>
		/// Add instrumrnt toolbar item
		/// </summary>
		protected ToolBarRendererImageButtonItem addInstrumentToolbarItem;

		/// <summary>
		/// Instrument list toolbar item
		/// </summary>
		ToolBarRendererImageButtonItem instrumentListToolbarItem;

		/// <summary>
		/// Indicator manager toolbar item
		/// </summary>
		ToolBarRendererButtonItem indicatorManagerToolbarItem;

		/// <summary>
		/// Indicator lodaing lable toolbar item
		/// </summary>
		ToolBarRendererLabelItem indicatorLoadingToolbarItem;

		/// <summary>
		/// Lock panel toolbar item
		/// </summary>
		protected ToolBarRendererImageButtonItem lockPanelToolbarItem;

		/// <summary>
		/// Processing text toolbar item
		/// </summary>
		ToolBarRendererLabelItem processingTextToolbarItem;

		#endregion Toolbar items

		///<summary>
		/// Symbol List Context Menu Manager
		/// </summary>
		protected SymbolListContextMenuManager symbolListContextMenuManager;

		#endregion Fields

		/// <summary>
		/// Default panel size when creating
		/// </summary>
		public override Size DefaultSize => new(UnitSize.Width, UnitSize.Height * 2);

		/// <summary>
		/// Initializes a new instance of the WatchList
		/// </summary>
		protected Watchlist()
		{
			// The dictionary is keyed by symbol Id. Each row item receives its entry, so comment
			// edits reach both the table and the saved settings.
			watchlistAdditionalInfo = new Dictionary<string, WatchlistTableItemAdditionalInfo>();
			// Indices 0 to 25 are exactly those that GetRTDFormulaForColumn maps to a function and
			// field; the Copy RTD formula submenu gets one entry per index here.
			ColumnsAllowedForRTD = new[] { 0, 1, 2, 3, 4, 5, 6, 7, 8, 9, 10, 11, 12, 13, 14, 15, 16, 17, 18, 19, 20, 21, 22, 23, 24, 25 };
		}

		#region Properties

		/// <summary>
		/// Panel settings
		/// </summary>
		public override IList<SettingItem> Settings
		{
			get
			{
				// Items are added in this order: the base settings, the hidden indicator group,
				// the hidden CurrentSymbols list, the hidden comment group keyed by symbol Id,
				// then the lock and close-confirmation flags.
				IList<SettingItem> settings = base.Settings;
				settings.Add(SettingsIndicators);

				// Each row symbol is stored under its name together with the symbol object;
				// SettingsToLayout drops this group again.
				List<SettingItem> symbols = new();
				foreach (Symbol symbol in table.GetItems<Symbol>())
					symbols.Add(new SettingItemSymbol(symbol.Name, symbol));

				settings.Add(new SettingItemGroup("CurrentSymbols", symbols) { VisibilityMode = VisibilityMode.Hidden });

				List<SettingItem> additionalInfo = watchlistAdditionalInfo.Values
					.Select(s => (SettingItem)new SettingItemString(s.Id, s.Comment))
					.ToList();

				settings.Add(new SettingItemGroup("AdditionalInfoGroup", additionalInfo) { VisibilityMode = VisibilityMode.Hidden });
				settings.Add(new SettingItemBoolean("LockWatchlist", LockWatchlist) { Text = "Locked", SortIndex = 200 });
				settings.Add(new SettingItemBoolean("ShowConfirmationOnClosePanel", UseCloseConfirmation, 50) { Text = loc._("Confirm on panel's close") });

				return settings;
			}
			set
			{
				// The setter restores indicators before it hands the values to the base class and
				// before it re-adds rows.
				SettingsHolder holder = new(value);

				if (holder.TryGetValue("Indicators", out SettingItem item))
					SettingsIndicators = item;

				// The button action codes are captured before base.Settings runs, so a change to
				// any of them is detected at the end and triggers a full table refresh.
				string previousCodes = string.Join(",", buttonActions.Select(i => i.Code).ToArray());

				base.Settings = value;

				if (holder.TryGetValue("AdditionalInfoGroup", out item))
				{
					// The whole dictionary is replaced; rows added afterwards find their entries
					// by symbol Id in AddNewTableRow.
					watchlistAdditionalInfo = (item.Value as IList<SettingItem>)?
						.Select(i => new WatchlistTableItemAdditionalInfo(i.Name, i.Value.ToString()))
						.ToDictionary(k => k.Id, v => v);
				}

				if (holder.TryGetValue("CurrentSymbols", out item))
				{
					// Rows are only added here, not populated. A later Populate call without a
					// symbol parameter populates every existing row.
					Symbol[] symbols = (item.Value as IList<SettingItem>)?
						.Select(i => i.Value)
						.OfType<Symbol>()
						.ToArray();

					foreach (Symbol symbol in symbols)
						AddNewTableRow(symbol, "");
				}

				if (holder.TryGetValue("LockWatchlist", out item))
					LockWatchlist = (bool)item.Value;

				// The close-confirmation flag is taken only when it was changed by hand.
				// UseCloseConfirmation writes a static property, so the new value applies to every
				// watchlist.
				if (holder.TryGetValue("ShowConfirmationOnClosePanel", out item) && item.ValueChangingReason == SettingItemValueChangingReason.Manually)
					UseCloseConfirmation = (bool)item.Value;

				// The item refresh runs only when the joined button codes differ from those
				// captured before base.Settings.
				if (previousCodes != string.Join(",", buttonActions.Select(i => i.Code).ToArray()))
					table.UpdateAllItems();
			}
		}

		/// <summary>
		/// Settings saved to the layout (without the current symbols)
		/// </summary>
		public override IList<SettingItem> SettingsToLayout
		{
			get
			{
				// SettingsHolder indexes the base list by name, so the symbol group can be removed
				// by key before the rest is returned.
				SettingsHolder holder = new(base.SettingsToLayout);
				holder.Remove("CurrentSymbols");
				return holder.Values.ToList();
			}
		}

		/// <summary>
		/// Lock panel
		/// </summary>
		public bool LockWatchlist
		{
			get => locked;
			set
			{
				// Locking turns off row and column reordering, sorting, filtering and the group
				// and header menus. It also disables the add and indicator buttons and makes the
				// comment cell of each existing row read-only, and Table_AfterEditItem ignores
				// edits while the panel is locked.
				locked = value;

				table.AllowRowsReordering = !LockWatchlist;
				table.LockSorting = LockWatchlist;
				table.AllowColumnsReordering = !LockWatchlist;
				table.AllowFilter = !LockWatchlist;
				table.AllowGroupContextMenu = !LockWatchlist;
				table.AllowHeaderContextMenu = !LockWatchlist;

				// These toolbar items must already exist, so the setter can be used only after
				// InitializeToolbar has run in Initialize.
				addInstrumentToolbarItem.Enabled = !LockWatchlist;
				indicatorManagerToolbarItem.Enabled = !LockWatchlist;
				lockPanelToolbarItem.Checked = LockWatchlist;

				UpdateSymbolListButtonEnability();

				foreach (TableRow row in table.RowsArray)
					row.cells[26].ReadOnly = value;
			}
		}

		/// <summary>
		/// Processing text in the toolbar
		/// </summary>
		public string ProcessingText
		{
			get => processingText;
			set
			{
				processingText = value;

				// Before InitializeToolbar runs, the text is stored but not shown until a later
				// assignment.
				if (processingTextToolbarItem != null)
				{
					processingTextToolbarItem.Text = value;
					toolBarRenderer?.BGisDirty();
				}
			}
		}

		/// <summary>
		/// Symbol of the first selected row
		/// </summary>
		public override Symbol CurrentSymbol
		{
			get
			{
				// With several rows selected, the first selected row's symbol is returned; with
				// none, the base value is used.
				if (table != null && table.SelectedItems.Count > 0)
					return table.SelectedItems[0].CurrentSymbol;

				return base.CurrentSymbol;
			}
			set
			{
				// A null value is ignored and the selection stays unchanged; any other symbol
				// replaces the selection through ChangeRowSelection.
				if (value == null)
					return;

				ChangeRowSelection(value);
			}
		}

		/// <summary>
		/// General settings of all watchlist panels
		/// </summary>
		public static IList<SettingItem> GeneralSettings
		{
			get
			{
				// Exposes the static close-confirmation flag, which all watchlist panels share, as
				// a hidden setting.
				return new List<SettingItem>
				{
					new SettingItemBoolean("ShowConfirmationOnClosePanel", ShowConfirmationOnClosePanel) { VisibilityMode = VisibilityMode.Hidden },
				};
			}
			set
			{
				SettingsHolder holder = new(value);

				if (holder.TryGetValue("ShowConfirmationOnClosePanel", out SettingItem item))
					ShowConfirmationOnClosePanel = (bool)item.Value;
			}
		}

		/// <summary>
		/// Show confirmation when the panel is closed
		/// </summary>
		private static bool ShowConfirmationOnClosePanel { get; set; }

		/// <summary>
		/// Use confirmation on panel close
		/// </summary>
		public override bool UseCloseConfirmation
		{
			// Backed by the static ShowConfirmationOnClosePanel, so the value is shared by every
			// watchlist instance instead of being kept per panel.
			get => ShowConfirmationOnClosePanel;
			set => ShowConfirmationOnClosePanel = value;
		}

		#endregion Properties

		#region Overrides

		/// <summary>
		/// See <see cref="TradingPlatform.PresentationLayer.Plugins.PopupPlugin.AssociatedTableItem"/>.
		/// </summary>
		protected override TableItem AssociatedTableItem => new WatchListTableItem();

		/// <summary>
		/// Initializes this instance
		/// </summary>
		public override void Initialize()
		{
			// Called each time after constructor has been executed. Override it to perform initialization actions
			base.Initialize();

			// These flags are set before the menus are built, because AllowBroadcastTableRTD is
			// read further down to decide whether the table-wide RTD entry is added.
			AllowDataExport = true;
			this.AlertsAllowed = true;
			AllowBroadcastTableRTD = true;

			symbolListContextMenuManager = new SymbolListContextMenuManager();
			symbolListContextMenuManager.OnAppendToWatchlistClick += SymbolListContextMenuManager_OnAppendToWatchlistClick;
			symbolListContextMenuManager.OnReplaceToWatchlistClick += SymbolListContextMenuManager_OnReplaceToWatchlistClick;

			// The toolbar is created before any later code touches its items; Localize at the end
			// of this method sets their tooltips.
			InitializeToolbar();

			table.AllowShowUnit = true;
			table.DeletePressed += Table_OnDeletePressed;
			table.AfterEditItem += Table_AfterEditItem;
			table.AfterButtonItem += Table_AfterButtonItem;
			// New rows are appended after the existing ones.
			table.AddToEnd = true;

			table.AllowRowsReordering = true;
			table.ShowCreatePanelContextMenu = true;
			table.NoDataGlyph = "\uE903";

			addSymbols = new NativeMenuItem
			{
				Text = loc._("Add symbols"),
				Action = AddSymbolsMenuItemClick,
				ClickType = NativeMenuClickType.LeftButton,
			};

			removeSelected = new NativeMenuItem
			{
				Text = loc._("Remove selected"),
				Action = RemoveSelectedMenuItemClick,
				ClickType = NativeMenuClickType.LeftButton,
			};

			clearAll = new NativeMenuItem
			{
				Text = loc._("Clear all"),
				Action = ClearAllMenuItemClick,
				ClickType = NativeMenuClickType.LeftButton,
			};

			// The item toggles LockWatchlist, and ShowContextMenu switches its caption between
			// Lock and Unlock.
			lockPanel = new NativeMenuItem
			{
				Text = loc._("Lock panel"),
				Action = arg => LockWatchlist = !LockWatchlist,
				ClickType = NativeMenuClickType.LeftButton
			};

			addAlert = new NativeMenuItem
			{
				Text = loc._("Add alert"),
				Action = AddNewAlertClick,
				ClickType = NativeMenuClickType.LeftButton,
			};

			addPriceAlertMenuItem = new NativeMenuItem
			{
				Text = loc._(AlertMonitorType.Simple.GetDescription()),
				Action = OnAddPriceAlertClick,
				ClickType = NativeMenuClickType.LeftButton,
			};

			addSymbolAlertMenuItem = new NativeMenuItem
			{
				Text = loc._(AlertMonitorType.Symbol.GetDescription()),
				Action = OnAddSymbolAlert,
				ClickType = NativeMenuClickType.LeftButton,
			};

			addAdvancedAlertMenuItem = new NativeMenuItem
			{
				Text = loc._(AlertMonitorType.Advanced.GetDescription()),
				Action = OnAddAdvancedAlert,
				ClickType = NativeMenuClickType.LeftButton,
			};

			// The three typed alert items sit under a second Add alert parent, which
			// ShowContextMenu enables only when exactly one selected row has a symbol.
			addAlertMenuItem = new NativeMenuItem
			{
				Text = loc._("Add alert"),
				Items = new()
				{
					addPriceAlertMenuItem,
					addSymbolAlertMenuItem,
					addAdvancedAlertMenuItem,
				},
			};

			// The rollover submenu is built when it opens. It returns null when there is no single
			// selected symbol, when that symbol is not allowed for rollover, or when there are no
			// contracts. Otherwise it makes one item per contract, labelled with its name and
			// short expiration date, disabled for the current symbol and calling Rollover for the
			// chosen contract.
			rolloverMenuItem = new NativeMenuItem
			{
				ItemsInitizalizationFunc = () =>
				{
					var selectedItem = GetSingleSelectedItem();
					if (selectedItem?.CurrentSymbol == null || !selectedItem.CurrentSymbol.IsAllowedForRollover())
						return null;

					var contracts = Core.Instance.GetSymbolsForRollover(selectedItem.CurrentSymbol);
					if (contracts == null)
						return null;

					return contracts.Select(contract => new NativeMenuItem
					{
						Text = $"{contract.Name} ({contract.ExpirationDate:d})",
						Enabled = !Equals(contract, selectedItem.CurrentSymbol),
						Action = _ => Rollover(selectedItem, contract),
					}).ToList();
				},
			};

			// context menu
			table.ContextMenuItems.Add(addSymbols);
			table.ContextMenuItems.Add(removeSelected);
			table.ContextMenuItems.Add(clearAll);
			table.ContextMenuItems.Add(lockPanel);
			table.ContextMenuItems.Add(addAlert);
			table.ContextMenuItems.Add(addAlertMenuItem);
			table.ContextMenuItems.Add(rolloverMenuItem);

			CopyRtdFormulaMenuItem = new NativeMenuItem
			{
				Text = loc._("Copy RTD formula"),
			};

			CopyRtdFormulaMenuItem.Items = new List<NativeMenuItem>();

			// One copy entry per allowed column, captioned with that column's header; each lambda
			// captures its own loop value, so each entry copies its own column.
			foreach (var columnIndex in ColumnsAllowedForRTD)
			{
				CopyRtdFormulaMenuItem.Items.Add(new NativeMenuItem
				{
					Text = table.columns[columnIndex].HeaderText,
					Action = item => CopyRTDFormula(columnIndex),
					Tag = columnIndex
				});
			}

			CopyRtdFormulaMenuItem.Items.Add(new NativeMenuSeparator());
			// Both "All above" entries call CopyRTDFormula without a column index, which selects
			// every visible allowed column.
			CopyRtdFormulaMenuItem.Items.Add(CopyRtdFormulaAllAboveMenuItem = new NativeMenuItem() { Text = loc._("All above"), Action = item => CopyRTDFormula() });
			CopyRtdFormulaMenuItem.Items.Add(CopyRtdFormulaAllAboveWithHeadersMenuItem = new NativeMenuItem() { Text = loc._("All above + Headers"), Action = item => CopyRTDFormula(includeHeaders: true) });
			table.ContextMenuItems.Add(CopyRtdFormulaMenuItem);

			// The table-wide formula entry is added only when broadcasting is allowed;
			// ShowContextMenu sets its enabled state separately.
			if (AllowBroadcastTableRTD)
			{
				CopyRtdFormulaMenuItem.Items.Add(new NativeMenuSeparator());
				CopyRtdFormulaMenuItem.Items.Add(CopyTableRtdFormulaMenuItem);
			}

			// Columns 30, 31 and 32 pair with the three plugin codes in order, so buttonActions[i]
			// belongs to column 30 + i. AddNewTableRow, Act_ButtonColorChanged and
			// CheckButtonActionTradingEnability all rely on this pairing.
			var buttonsRTD = new[] { 30, 31, 32 };
			var infos = new[] { "ChartPanel", "MarketDepthPanel", "TimeAndSalesPanel" };

			var actions = new List<WatchlistPanelButtonAction>();

			for (var i = 0; i < buttonsRTD.Length; i++)
			{
				WatchlistPanelButtonAction act = new(true) { Code = infos[i] };

				table.columns[buttonsRTD[i]].AllowFiltering = false;
				// The action is stored as the column's AdditionalSettings, and
				// Table_AfterButtonItem reads it back from there on a click.
				table.columns[buttonsRTD[i]].AdditionalSettings = act;

				table.columns[buttonsRTD[i]].ContentAlignment = DataGridViewContentAlignment.MiddleCenter;

				actions.Add(act);

				act.CodeChanged += ButtonAction_CodeChanged;
				act.ButtonTextChanged += Act_ButtonTextChanged;
				act.ButtonColorChanged += Act_ButtonColorChanged;
				act.Click += ActionButton_Click;
			}

			buttonActions = actions.ToArray();

			table.columns[52].ContentAlignment = DataGridViewContentAlignment.MiddleCenter;

			// Indicator entries are added after all other context menu entries, so they appear
			// below them.
			this.InitializeIndicators();

			// The load processor must be running before Populate pushes symbol-loading work to it.
			taskLoadProcessor.Start();
			Localize();
			RegisterService<SymbolsMappingPluginService>();
		}

		/// <summary>
		/// Action button click
		/// </summary>
		/// <param name="pluginName"></param>
		/// <param name="pluginParameters"></param>
		protected virtual void ActionButton_Click(string pluginName, PluginParameters pluginParameters)
		{
			// The base panel does nothing when an action button is clicked; derived panels can
			// override this.
			return;
		}

		/// <summary>
		/// Action Button Colo rChanged
		/// </summary>
		private void Act_ButtonColorChanged()
		{
			try
			{
				// The three button cells of each row take the current colours of their actions,
				// and the table repaints afterwards.
				foreach (var row in table.RowsArray)
				{
					row.cells[30].QuickTableEditingInfo.ButtonColor = buttonActions[0].ButtonColor;
					row.cells[31].QuickTableEditingInfo.ButtonColor = buttonActions[1].ButtonColor;
					row.cells[32].QuickTableEditingInfo.ButtonColor = buttonActions[2].ButtonColor;
				}

				table.BGIsDirty();
			}
			catch (Exception ex)
			{
				Core.Instance.Loggers.Log(ex);
			}
		}

		/// <summary>
		/// Action Button Text Changed
		/// </summary>
		private void Act_ButtonTextChanged()
		{
			try
			{
				// A full item update redraws every cell, including the buttons with their new
				// text.
				table.UpdateAllItems();
				table?.BGIsDirty();
			}
			catch (Exception ex)
			{
				Core.Instance.Loggers.Log(ex);
			}
		}

		/// <summary>
		/// Button Action CodeChanged
		/// </summary>
		private void ButtonAction_CodeChanged()
		{
			try
			{
				// After a code change, the button visibility of every row is computed again.
				for (int row = 0; row < table.RowsArray.Count; row++)
				{
					CheckButtonActionTradingEnability(table.RowsArray[row]);
				}

				table.BGIsDirty();
			}
			catch (Exception ex)
			{
				Core.Instance.Loggers.Log(ex);
			}
		}

		/// <summary>
		///  Populate is called when panel is first created or has been dragged and dropped on. Override it to populate panel with any data which is needed.
		/// </summary>
		/// <see cref="IPlugin.Populate(PluginParameters)">Populate</see>
		public override void Populate(PluginParameters args = null)
		{
			try
			{
				// Pending symbol loading is cancelled and the indicator cache is cleared before
				// any rows are added or repopulated.
				this.ProcessingText = string.Empty;
				AbortLoadingSymbols();
				indicatorsCalculationCache.Clear();

				// The presence of a bool Clear parameter triggers clearing; the value itself is
				// not read.
				if (args?.GetParam("Clear") is bool)
				{
					ClearAllSymbols();
				}

				// A PARAMETER holding a sequence of symbols is added as new rows. Otherwise every
				// existing row is repopulated, which covers rows restored by the Settings setter.
				if (args?.GetParam("PARAMETER") is IEnumerable<Symbol> symbols)
				{
					AddSymbols(symbols.ToArray());
				}
				else
				{
					WatchListTableItem[] items = table.GetTableItems<WatchListTableItem>().ToArray();
					PopulateSymbolItems(items);
				}

				UpdateSymbolListButtonEnability();
			}
			catch (Exception ex)
			{
				Core.Instance.Loggers.Log(ex);
			}
		}

		/// <summary>
		/// On Layout Updated
		/// </summary>
		protected override void OnLayoutUpdated()
		{
			base.OnLayoutUpdated();

			if (table != null)
			{
				// When the toolbar is shown, the table is pushed down by 30 pixels, which matches
				// the toolbar's fixed height of 30 set below.
				table.Layout.Margin = NonClientMargin
						.AddTop(ShowToolBar ? 30 : 0);
			}

			if (toolBarRenderer != null)
			{
				toolBarRenderer.Layout.Margin = NonClientMargin;
				toolBarRenderer.Layout.VerticalAlignment = NativeVerticalAlignment.Top;
				toolBarRenderer.Layout.Height = 30;
			}
		}

		/// <summary>
		/// Dispose is called when panel is destroyed
		/// </summary>
		/// <see cref="IPlugin.Dispose">Dispose</see>
		public override void Dispose()
		{
			// Teardown runs in this order: handlers detached, toolbar disposed, pending loads
			// cancelled, indicators disposed, load processor stopped, then the base class.
			if (symbolListContextMenuManager != null)
			{
				symbolListContextMenuManager.OnReplaceToWatchlistClick -= SymbolListContextMenuManager_OnReplaceToWatchlistClick;
				symbolListContextMenuManager.OnAppendToWatchlistClick -= SymbolListContextMenuManager_OnAppendToWatchlistClick;
			}

			if (toolBarRenderer != null)
			{
				toolBarRenderer.Dispose();
				toolBarRenderer = null;
			}

			AbortLoadingSymbols();

			DisposeIndicators();
			taskLoadProcessor.Stop();
			base.Dispose();
		}

		/// <summary>
		/// OnAsyncTimer  is called every 500mc (half second). Do not override OnTimer, instead use OnAsyncTimer for polling external data sources. Do NOT
		/// perform any GUI updates on this event.
		/// </summary>
		public override void OnAsyncTimer()
		{
			base.OnAsyncTimer();

			OnAsyncTimerIndicators();
			UpdateSymbolListButtonEnability();

			// recalculatePeriod is 3000 / 500 = 6. The counter is compared before it is
			// incremented, so the check passes once it has reached 6, which is every seventh call,
			// and then restarts from 0.
			if (recalculateCounter++ >= recalculatePeriod)
			{
				recalculateCounter = 0;
				RecalculateItems();
			}

			// The comment-edit handler only requests regrouping, and the regroup itself runs here
			// on the timer.
			if (needRegroupTable)
			{
				needRegroupTable = false;
				table?.Regroup();
			}
		}

		/// <summary>
		/// Calls recalculate items 
		/// </summary>
		private void RecalculateItems()
		{
			try
			{
				foreach (var tableItem in table.GetTableItems<WatchListTableItem>())
				{
					tableItem.Recalculate();
				}
			}
			catch (Exception ex)
			{
				Core.Instance.Loggers.Log(ex);
			}
		}

		/// <summary>
		/// Update panel settings
		/// </summary>
		public override void UpdateSettings()
		{
			base.UpdateSettings();

			// AbbreviateVolumes is static on WatchListTableItem, so it applies to every watchlist;
			// the cast expects the setting to hold a bool.
			WatchListTableItem.AbbreviateVolumes = (bool)Application.Instance.Settings.GetSettingValue("AbbreviateVolumes");

			table.UpdateAllItems(true);
		}

		/// <summary>
		/// Localize is called when application localization changed (even if dock is not active). Do your translation job here if your panel is using localization
		/// </summary>
		/// <see cref="IPlugin.Localize">Localize</see>
		public override void Localize()
		{
			base.Localize();

			// Initialize also calls this method at its end, and it dereferences toolbar and menu
			// items that must already exist.
			table.NoDataMessage = loc._("No symbols to show");
			table.NoDataComment = loc._("Add some symbols to watch them");

			instrumentListToolbarItem.Tooltip = loc._("Saved lists");
			addInstrumentToolbarItem.Tooltip = loc._("Add new symbol");
			indicatorManagerToolbarItem.Tooltip = loc._("Added indicators");
			lockPanelToolbarItem.Tooltip = loc._("Lock panel");

			CopyRtdFormulaMenuItem.Text = loc._("Copy RTD formula");
			CopyRtdFormulaAllAboveMenuItem.Text = loc._("All above");
			CopyRtdFormulaAllAboveWithHeadersMenuItem.Text = loc._("All above + Headers");
			addAlertMenuItem.Text = loc._("Add alert");

			addPriceAlertMenuItem.Text = loc._(AlertMonitorType.Simple.GetDescription());
			addSymbolAlertMenuItem.Text = loc._(AlertMonitorType.Symbol.GetDescription());
			addAdvancedAlertMenuItem.Text = loc._(AlertMonitorType.Advanced.GetDescription());
			rolloverMenuItem.Text = loc._("Rollover");
		}

		/// <summary>
		/// OnThemeChanged is called when a theme changed.
		/// </summary>
		public override void OnThemeChanged()
		{
			base.OnThemeChanged();

			// The alert colours are switched to the new theme's buy and sell colours.
			FixAlertsColor();

			// Under the branded application names, the custom palette is applied only when the
			// selected theme has the checked name; for any other theme, column 0's back colour is
			// reset to Color.Empty.
			if (IsLorleBexBrand)
			{
				if (Application.Instance.Themes.SelectedTheme.Name == "Markets.iQ")
				{
					FixLorleBexColor();
				}
				else
					table.columns[0].BackColor = Color.Empty;
			}
		}

		/// <summary>
		/// Is it LorleBex broker environment  
		/// </summary>
		private bool IsLorleBexBrand => Application.Instance.BrandingInformation?.ApplicationName == "Markets.iQ"
					|| Application.Instance.BrandingInformation?.ApplicationName == "Markets.iQTest";

		/// <summary>
		/// Fix colors for LorleBex theme
		/// </summary>
		private void FixLorleBexColor()
		{
			// Table, row and grid colours are fixed RGB values; only column 0 takes the theme's
			// primary back colour.
			table.TableBackColor = Color.FromArgb(254, 253, 151);
			table.RowBackColor = Color.FromArgb(254, 253, 151);
			table.columns[0].BackColor = Application.Instance.Themes.SelectedTheme.PrimaryBackColor;
			table.GridColor = Color.FromArgb(161, 152, 116);
			table.HeaderGridColor = Color.FromArgb(161, 152, 116);
		}

		/// <see cref="IPlugin.OnPluginStateChanged(PluginState)">On Plugin State Changed</see>
		protected override void OnPluginStateChanged()
		{
			base.OnPluginStateChanged();

			// Colours are applied once the plugin reaches Started; unlike OnThemeChanged, there is
			// no reset branch here.
			if (PluginState == PluginState.Started)
			{
				FixAlertsColor();

				if (IsLorleBexBrand)
				{
					if (Application.Instance.Themes.SelectedTheme.Name == "Markets.iQ")
					{
						FixLorleBexColor();
					}
				}
			}
		}

		/// <summary>
		/// Fixens alert color
		/// </summary>
		private void FixAlertsColor()
		{
			try
			{
				// Only alerts with these exact names are touched. An alert that is missing, or
				// whose first action is not a FillRowCustomAction, is skipped.
				TableAlert alert1 = table.alerts.alerts.FirstOrDefault(a => a.Name == "Coloring action 1") as TableAlert;
				if (alert1 != null && alert1.actions.Count > 0)
				{
					if (alert1.actions[0] is FillRowCustomAction action1)
						action1.ForeColor = Application.Instance.Themes.SelectedTheme.BuyColor;
				}

				TableAlert alert2 = table.alerts.alerts.FirstOrDefault(a => a.Name == "Coloring action 2") as TableAlert;
				if (alert2 != null && alert2.actions.Count > 0)
				{
					if (alert2.actions[0] is FillRowCustomAction action2)
						action2.ForeColor = Application.Instance.Themes.SelectedTheme.SellColor;
				}


				// For one branded application name, the second action of each alert also gets the
				// primary text colour.
				if (Application.Instance.BrandingInformation?.ApplicationName == "Markets.iQ")
				{
					if (alert1 != null && alert1.actions.Count > 1)
					{
						if (alert1.actions[1] is FillRowCustomAction action3)
							action3.ForeColor = Application.Instance.Themes.SelectedTheme.PrimaryTextColor;
					}

					if (alert2 != null && alert2.actions.Count > 1)
					{
						if (alert2.actions[1] is FillRowCustomAction action4)
							action4.ForeColor = Application.Instance.Themes.SelectedTheme.PrimaryTextColor;
					}
				}

				// Refresh the colors
				table.ApplyAlertTrigger(true);
			}
			catch (Exception ex)
			{
				Core.Instance.Loggers.Log(ex);
			}
		}

		/// <summary>
		/// Provides a settings dialog for this plugin. Override this property to provide your own settings dialog.
		/// </summary>
		/// <value>The settings dialog.</value>
		protected override void ShowPanelSettings(string group = "View", ICustomizable customizable = null)
		{
			// A locked panel refuses its settings dialog and shows a notification instead.
			if (LockWatchlist)
			{
				Application.Instance.Notifications.ShowNotification("Panel", "locked", "locked", NativeWindowDefaultPositionType.ParentCenter);
				return;
			}

			base.ShowPanelSettings(group, customizable);
		}

		#endregion

		#region Menu button processing

		/// <summary>
		/// When you click on the menu item Add symbols
		/// </summary>
		/// <param name="item"></param>
		private void AddSymbolsMenuItemClick(NativeMenuItem item)
		{
			ShowSymbolLookup();
		}

		/// <summary>
		/// Remove selected rows
		/// </summary>
		private void RemoveSelectedRows()
		{
			// Both the Delete key and the Remove selected menu item end up here, so this lock
			// check covers both.
			if (LockWatchlist) return;

			table?.RemoveSelectedItems();
			UpdateSymbolListButtonEnability();
		}

		/// <summary>
		/// When you click on the menu item Remove selected
		/// </summary>
		/// <param name="item"></param>
		private void RemoveSelectedMenuItemClick(NativeMenuItem item)
		{
			RemoveSelectedRows();
		}

		/// <summary>
		/// When you click on the menu item Clear all symbols
		/// </summary>
		/// <param name="item"></param>
		private void ClearAllMenuItemClick(NativeMenuItem item)
		{
			ClearAllSymbols();
		}

		/// <summary>
		/// Add alert event handler
		/// </summary>
		/// <param name="item"></param>
		private void AddNewAlertClick(NativeMenuItem item)
		{
			// TableAlertsData is read, extended and assigned back, so the new alert is stored
			// through the property setter.
			var currentAlerts = TableAlertsData;
			var defaultName = $"Action ";
			var iter = 1;
			// Names are compared only against alerts that are neither filter nor search alerts.
			// The loop picks the lowest free number: with Action 1 and Action 3 present, it
			// produces Action 2.
			var allAlertNames = currentAlerts
				.Where(a => !a.FilterAlert && !a.SearchAlert)
				.Select(a => a.Name).ToList();
			while (true)
			{
				if (!allAlertNames.Contains(defaultName + iter.ToString()))
				{
					break;
				}
				iter++;
			}
			// The new alert starts disabled.
			var newAlert = new AlertData
			{
				Name = defaultName + iter.ToString(),
				Enabled = false,
				IsColoringAlert = false,
				FilterAlert = false,
				SearchAlert = false,
			};
			var symbolName = table.SelectedItems?.FirstOrDefault()?.CurrentSymbol?.Name;
			TableColumn column = table.columns[0];
			// With a selected symbol, the alert gets one condition that column 0 equals the
			// symbol's name; without a selection, it has no condition groups.
			if (symbolName != null)
			{
				newAlert.Groups = new List<ConditionGroup>
				{
					new ConditionGroup
					{
						ConditionItems = new List<ConditionItem>
						{
							new ConditionItem
							{
								Column = new ColumnBaseInformation(column.HeaderKey, TableBaseType.Watchlist, column.HeaderText),
								Column1Offset = 0,
								Column2 = null,
								Column2Offset = 0,
								ConditionType = TableConditionType.IsEqual,
								ConditionValue = symbolName
							}
						}
					}
				};
			}
			currentAlerts.Add(newAlert);
			TableAlertsData = currentAlerts;
			// The alert settings open on the new alert, which is found by its name.
			base.ShowAlertSettings(newAlert.Name);
		}

		/// <summary>
		/// Show context menu
		/// </summary>
		/// <param name="contextMenu">The context menu</param>
		protected override void ShowContextMenu(NativeContextMenu contextMenu)
		{
			lockPanel.Text = LockWatchlist
					? loc._("Unlock panel")
					: loc._("Lock panel");

			addSymbols.Enabled = !LockWatchlist;
			// Remove selected and Clear all need something to act on and an unlocked panel.
			removeSelected.Enabled = (table.SelectedItems.Count > 0) && !LockWatchlist;
			clearAll.Enabled = (table.RowsArray.Count > 0) && !LockWatchlist;
			indicatorsMenuItem.Enabled = !LockWatchlist;

			// The cast expects EnableRTD to hold a bool. The RTD submenu is shown when RTD is
			// enabled in the application, or when table broadcast is both allowed and switched on;
			// with broadcast on, it stays enabled even without a selection.
			bool enableRTD = (bool)Application.Instance.Settings.GetSettingValue("EnableRTD");

			bool requiredDataright = AllowBroadcastTableRTD && BroadcastTableRTD;
			CopyRtdFormulaMenuItem.Visible = enableRTD || requiredDataright;
			CopyRtdFormulaMenuItem.Enabled = (table.SelectedItems.Count > 0) || requiredDataright;

			// Every child, separators included, takes the parent's enabled state, and the
			// table-wide entry is then set again from the broadcast flag alone.
			foreach (NativeMenuItem item in CopyRtdFormulaMenuItem.Items)
			{
				item.Enabled = CopyRtdFormulaMenuItem.Enabled;
			}

			CopyTableRtdFormulaMenuItem.Enabled = requiredDataright;

			// The alert and rollover entries need exactly one selected row, because
			// GetSingleSelectedItem returns null otherwise.
			var selectedItem = GetSingleSelectedItem();
			addAlertMenuItem.Enabled = selectedItem?.CurrentSymbol != null;
			rolloverMenuItem.Visible = selectedItem?.CurrentSymbol != null && selectedItem.CurrentSymbol.IsAllowedForRollover();

			// The indicator submenu is rebuilt before the base class shows the menu.
			ShowContextMenuIndicators(contextMenu);
			base.ShowContextMenu(contextMenu);
		}

		/// <summary>
		/// Adds price alert
		/// </summary>
		/// <param name="item"></param>
		private void OnAddPriceAlertClick(NativeMenuItem item)
		{
			OpenAlertScreen(AlertMonitorType.Simple);
		}

		/// <summary>
		/// Adds symbol alert
		/// </summary>
		/// <param name="item"></param>
		private void OnAddSymbolAlert(NativeMenuItem item)
		{
			OpenAlertScreen(AlertMonitorType.Symbol);
		}

		/// <summary>
		/// Adds advanced alert
		/// </summary>
		/// <param name="item"></param>
		private void OnAddAdvancedAlert(NativeMenuItem item)
		{
			OpenAlertScreen(AlertMonitorType.Advanced);
		}

		/// <summary>
		/// Opens the alert screen of the given type for the selected symbol
		/// </summary>
		/// <param name="alertMonitorType"></param>
		private void OpenAlertScreen(AlertMonitorType alertMonitorType)
		{
			var selectedItem = GetSingleSelectedItem();

			if (selectedItem?.CurrentSymbol == null)
				return;

			// Default alert parameters are created for the chosen type and the selected symbol.
			AlertMonitorParameters alertMonitorParameters = AlertMonitorFactory.Instance.CreateDefaultAlertMonitorParameters(alertMonitorType, selectedItem.CurrentSymbol);

			// Advanced alerts open their own screen; the Simple and Symbol types share the simple
			// screen and differ only in their default parameters.
			string command = alertMonitorType == AlertMonitorType.Advanced ? "AdvancedAlertScreen" : "SimpleAlertScreen";

			Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
			{
				Name = command,
				Parameters = new PluginParameters("PARAMETER", alertMonitorParameters)
					.Add("SYMBOL", selectedItem.CurrentSymbol),
			});
		}

		#endregion Menu button processing

		#region SymbolListContextMenu event
		private void SymbolListContextMenuManager_OnReplaceToWatchlistClick(SymbolList symbolList)
		{
			// Replacing clears the table and aborts pending loads before it adds the list's
			// symbols, while appending only adds them.
			ClearAllSymbols();
			AddSymbols(symbolList.Symbols.ToArray());
		}

		private void SymbolListContextMenuManager_OnAppendToWatchlistClick(SymbolList symbolList)
		{
			AddSymbolList(symbolList);
		}
		#endregion

		#region Work with Symbols

		/// <summary>
		/// Add symbols to watchlist and populate them
		/// </summary>
		/// <param name="symbols"></param>
		protected void AddSymbols(params Symbol[] symbols)
		{
			// Rows are added synchronously so they appear at once; filling them with data runs
			// afterwards on the load queue.
			WatchListTableItem[] tableItems = symbols.Select(s => AddNewTableRow(s)).ToArray();
			PopulateSymbolItems(tableItems);
		}

		/// <summary>
		/// Add symbols to watchlist and populate them
		/// </summary>
		/// <param name="itemInfo">Info about symbol, such as symbol and comment</param>
		protected void AddSymbols(params WatchListTableItemInfoProvider[] itemInfo)
		{
			WatchListTableItem[] tableItems = itemInfo.Select(i => AddNewTableRow(i.Symbol, i.Comment)).ToArray();
			PopulateSymbolItems(tableItems);
		}

		/// <summary>
		/// Populate symbols by additional information from API
		/// </summary>
		/// <param name="tableItems"></param>
		private void PopulateSymbolItems(WatchListTableItem[] tableItems)
		{
			if (tableItems == null)
			{
				return;
			}

			// The token is taken now, so an AbortLoadingSymbols call after this push cancels this
			// batch, while batches pushed later get the new token.
			CancellationToken token = cancellationSource.Token;
			taskLoadProcessor.Push(() =>
			{
				for (int i = 0; i < tableItems.Length; i++)
				{
					// Cancellation is checked before each item, and items already processed stay
					// populated.
					if (token.IsCancellationRequested)
						break;

					// The text reads, for example, "Loading symbols (3/10)" while the third of ten
					// items loads.
					ProcessingText = $"{loc._("Loading symbols")} ({i + 1}/{tableItems.Length})";
					tableItems[i].PopulateSymbol();

					// Each populated symbol is registered with the indicator cache so that
					// indicator columns are calculated for it.
					indicatorsCalculationCache.AddSymbol(tableItems[i].CurrentSymbol);

					// The row may have been removed while the batch was waiting, and in that case
					// the button check is skipped.
					TableRow row = table.FindRow(tableItems[i].ItemId);
					if (row != null)
					{
						CheckButtonActionTradingEnability(row, tableItems[i].CurrentSymbol);
					}
				}

				UpdateSymbolListButtonEnability();
				UpdateTitle();

				// The progress text is cleared only when no other batch is queued, so a batch that
				// follows keeps showing its own progress.
				if (taskLoadProcessor.QueueDepth == 0)
					ProcessingText = "";
			});
		}

		/// <summary>
		/// Add symbol to watchlist
		/// </summary>
		/// <param name="symbol"></param>
		private WatchListTableItem AddNewTableRow(Symbol symbol, string comment = "")
		{
			// Each symbol Id has one additional-info entry, which is reused if it exists, so a
			// symbol added again or restored from settings keeps its comment.
			if (!watchlistAdditionalInfo.ContainsKey(symbol.Id))
				watchlistAdditionalInfo[symbol.Id] = new WatchlistTableItemAdditionalInfo(symbol.Id, string.Empty);

			WatchListTableItem row = new(symbol, watchlistAdditionalInfo[symbol.Id], buttonActions);

			// A non-empty comment argument overrides the stored one, and an empty string keeps the
			// stored one.
			if (!string.IsNullOrEmpty(comment))
				row.Comment = comment;

			TableRow tableRow = table.AddItem(row);

			#region Make some columns editable (type cell input)

			// Cell 26 is the comment cell. It is edited in place, applied on each input, and its
			// value is stored by Table_AfterEditItem.
			tableRow.cells[26].ReadOnly = false;
			tableRow.cells[26].QuickTableEditingInfo = new TableEditingInfo
			{
				ControlType = ControlType.InPlace,
				Settings = new SettingItemString("Comment", comment) { ApplyOnEachInput = true },
			};

			// Cells 30 to 32 become buttons coloured from buttonActions 0 to 2, and cell 52
			// becomes a plain button that Table_AfterButtonItem uses to open the alerts manager.
			tableRow.cells[30].ReadOnly = false; tableRow.cells[30].QuickTableEditingInfo = new TableEditingInfo
			{
				ControlType = ControlType.Button,
				ButtonColor = buttonActions[0].ButtonColor,
			};

			tableRow.cells[31].ReadOnly = false; tableRow.cells[31].QuickTableEditingInfo = new TableEditingInfo
			{
				ControlType = ControlType.Button,
				ButtonColor = buttonActions[1].ButtonColor,
			};

			tableRow.cells[32].ReadOnly = false; tableRow.cells[32].QuickTableEditingInfo = new TableEditingInfo
			{
				ControlType = ControlType.Button,
				ButtonColor = buttonActions[2].ButtonColor,
			};

			tableRow.cells[52].ReadOnly = false; tableRow.cells[52].QuickTableEditingInfo = new TableEditingInfo() { ControlType = ControlType.Button };

			#endregion
			return row;
		}

		/// <summary>
		/// Check button action trading enability
		/// </summary>
		/// <param name="row"></param>
		/// <param name="symbol"></param>
		private void CheckButtonActionTradingEnability(TableRow row, Symbol symbol = null)
		{
			// Without an explicit symbol, the row item's current symbol is used.
			if (symbol is null)
			{
				if (row.item is WatchListTableItem item)
					symbol = item.CurrentSymbol;
			}


			// A button is drawn when buying is allowed for the symbol, or when its action does not
			// require trading and the symbol is not fake. For example, a fake symbol on which
			// buying is not allowed hides all three buttons.
			bool isTradingAllowed = TradingOperations.IsAllowed(TradingOperation.Buy, new TradingOperationParameters() { Symbol = symbol }).Status == TradingOperationStatus.Allowed;

			row.cells[30].QuickTableEditingInfo.IsDrawControl =
				(!buttonActions[0].RequireTradingAllowed && symbol.State != BusinessObjectState.Fake) || isTradingAllowed;

			row.cells[31].QuickTableEditingInfo.IsDrawControl =
				(!buttonActions[1].RequireTradingAllowed && symbol.State != BusinessObjectState.Fake) || isTradingAllowed;

			row.cells[32].QuickTableEditingInfo.IsDrawControl =
				(!buttonActions[2].RequireTradingAllowed && symbol.State != BusinessObjectState.Fake) || isTradingAllowed;
		}

		private void AbortLoadingSymbols()
		{
			// The old source is cancelled so that queued batches holding its token stop, and a
			// fresh source is created for later batches.
			cancellationSource?.Cancel();
			cancellationSource = new CancellationTokenSource();
		}

		private void UpdateSymbolListButtonEnability()
		{
			if (instrumentListToolbarItem == null || table == null)
			{
				return;
			}

			// The saved-lists button is disabled when the panel is locked, or when there are
			// neither rows nor saved symbol lists.
			if ((table?.RowsArray?.Count == 0 && Core.Instance.SymbolListManager.Count == 0) || LockWatchlist)
			{
				instrumentListToolbarItem.Enabled = false;
			}
			else
			{
				instrumentListToolbarItem.Enabled = true;
			}
		}

		/// <summary>
		/// Symbols Clear
		/// </summary>
		protected void ClearAllSymbols()
		{
			// Pending loads are aborted before clearing, so no batch goes on filling rows that no
			// longer exist.
			AbortLoadingSymbols();
			this.table.ClearAll();
			UpdateSymbolListButtonEnability();
		}

		#region Work with symbols: Show save symbol list and symbol lookup
		/// <summary>
		/// Show symbol lookup
		/// </summary>
		private void ShowSymbolLookup()
		{
			Window.InvokeAsync(() =>
			{
				Action<IList<Symbol>> callback = new((symbols) =>
				{
					// A null result from the lookup is ignored; otherwise every chosen symbol is
					// added.
					if (symbols == null)
						return;

					AddSymbols(symbols.ToArray());
				});

				Rectangle windowRect = Window.Bounds;
				// The lookup opens 5 pixels in from the window's left edge and 55 pixels below its
				// top. It allows multiple selection and historical symbols, and this panel is its
				// owner.
				Point location = new(windowRect.Left + 5, windowRect.Top + 55);

				PluginParameters parameters = new PluginParameters()
					.Add("CALLBACK", callback)
					.Add("WINDOW_POSITION_TYPE", NativeWindowDefaultPositionType.Mouse)
					.Add("POSITION", location)
					.Add("SearchRequest", string.Empty)
					.Add("AddHistoricaSymbols", true)
					.Add("SelectionMode", SelectionMode.Multiple);

				Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
				{
					Name = "SymbolsLookupPlugin",
					Parameters = parameters,
					Owner = this
				});
				return true;
			});
		}

		/// <summary>
		/// Show save symbol list window
		/// </summary>
		private void ShowSaveSymbolListScreen()
		{
			// The menu opens at the screen point of the saved-lists button's top-left corner and
			// receives every symbol in the table.
			Point mousePosition = toolBarRenderer.PointToScreen(instrumentListToolbarItem.ClientRectangle.X, instrumentListToolbarItem.ClientRectangle.Y);

			symbolListContextMenuManager.ShowContextMenu(table.GetItems<Symbol>(), mousePosition);
		}
		#endregion
		private void Table_OnDeletePressed()
		{
			RemoveSelectedRows();
		}

		private void Table_AfterEditItem(object sender, TableItem item, int index, object value, int comboIndex)
		{
			// Edits are ignored while the panel is locked.
			if (LockWatchlist)
				return;

			if (index == 26) // Comment edit
			{
				// Only rows whose data object is a Symbol store comments.
				if (item.DataObject is not Symbol symbol)
					return;

				// A missing entry is created with the new value; an existing entry, which the row
				// item shares, is updated in place.
				if (!watchlistAdditionalInfo.ContainsKey(symbol.Id))
					watchlistAdditionalInfo[symbol.Id] = new WatchlistTableItemAdditionalInfo(symbol.Id, value.ToString());
				else
					watchlistAdditionalInfo[symbol.Id].Comment = value.ToString();

				item.OnUpdate();

				// When the table is grouped by the comment column, a regroup is requested for the
				// next timer tick.
				if (table.GroupIndex == 26)
					needRegroupTable = true;
			}
		}

		private void Table_AfterButtonItem(TableItem item, int index)
		{
			switch (index)
			{
				case 30: case 31: case 32:
					// The action comes from the column's AdditionalSettings, set in Initialize,
					// and runs only for items that have a non-null current symbol.
					if (table.columns[index].AdditionalSettings is WatchlistPanelButtonAction act && item is TradingPlatform.BusinessLayer.ICurrentSymbol tableItem && tableItem.CurrentSymbol != null)
						act.Action(tableItem.CurrentSymbol);
					break;

				case 52:
					Application.Instance.SendCommand(new ApplicationCommandOpenPlugin() { Name = "AlertsManagerScreen" });
					break;

				default:
					break;
			}
		}

		/// <summary>
		/// Remove all comments from watchlist
		/// </summary>
		private void ClearAllComments()
		{
			// Every stored entry is cleared, including entries for symbols no longer in the table,
			// and then the rows are refreshed.
			foreach (WatchlistTableItemAdditionalInfo item in watchlistAdditionalInfo.Values)
			{
				item.Clear();
			}

			table.UpdateAllItems();
		}

		#endregion

		private void ChangeRowSelection(Symbol symbol)
		{
			// The selection is cleared first, so a symbol that is not in the table leaves nothing
			// selected.
			table.ClearSelection();

			// The first row whose data object equals the symbol is selected and then scrolled into
			// view.
			var tableItem = table.GetTableItems<WatchListTableItem>(i => object.Equals(i.DataObject, symbol))?.FirstOrDefault();
			if (tableItem == null)
			{
				return;
			}

			var row = table.SelectRow(tableItem.ItemId);
			if (row == null)
			{
				return;
			}

			table.EnsureVisibleRow(row);
		}

		/// <summary>
		/// Hanle drop event
		/// </summary>
		/// <param name="ev"></param>
		public override void OnDragDrop(NativeDragEventArgs ev)
		{
			if (LockWatchlist) return;

			// Drops are ignored when the panel is locked, when the data is null or empty, or when
			// the drop comes from this same panel.
			if (ev.Data == null) return;
			if (ev.Data.Length == 0 || ev.Source == this) return;

			var list = new List<WatchListTableItemInfoProvider>();
			for (int i = 0; i < ev.Data.Length; i++)
			{
				// Any item exposing a non-null current symbol is accepted; only watchlist rows
				// bring their comments along.
				if (ev.Data[i] is ICurrentSymbol val && val.CurrentSymbol != null)
				{
					string comment = string.Empty;
					if (val is WatchListTableItem item)
						comment = item.Comment;

					list.Add(new WatchListTableItemInfoProvider(val.CurrentSymbol, comment));
				}
			}

			AddSymbols(list.ToArray());
		}

		/// <summary>
		/// List of supported drag and drop types, see <see cref="Type"/>
		/// </summary>
		protected override List<Type> DragDropSupportedTypes
		{
			get
			{
				var types = base.DragDropSupportedTypes;

				// Adding ICurrentSymbol lets dropped items of that type reach OnDragDrop.
				types.Add(typeof(ICurrentSymbol));

				return types;
			}
		}

		/// <summary>
		/// Panel toolbar getter
		/// </summary>
		protected override ToolBarRenderer TopToolBar => toolBarRenderer;

		/// <summary>
		/// Initialize panel toolbar
		/// </summary>
		private void InitializeToolbar()
		{
			// Items are added in this order: add symbol, saved lists and the processing label on
			// the left, then the loading label, indicator manager and lock button aligned to the
			// right.
			toolBarRenderer = new ToolBarRenderer(Window);
			toolBarRenderer.Initialize();
			toolBarRenderer.Padding = new NativeThickness(3, 3, 3, 0);

			toolBarRenderer.AddItem(addInstrumentToolbarItem = new ToolBarRendererButtonItem
			{
				Width = 20,
				Height = 20,
				Padding = 5,
				Mode = ToolBarRendererImageButtonItemMode.Push,
				Glyph = "\uE914",
			});

			toolBarRenderer.AddItem(instrumentListToolbarItem = new ToolBarRendererButtonItem
			{
				Width = 20,
				Height = 20,
				Padding = 5,
				Mode = ToolBarRendererImageButtonItemMode.Push,
				Glyph = "\uE91F",
			});

			toolBarRenderer.AddItem(processingTextToolbarItem = new ToolBarRendererLabelItem
			{
				Height = 16,
				HorizontalAligment = ToolBarRendererBaseItemHorizontalAligment.Left,
				ForeColor = Color.FromArgb(50, 219, 135),
				Padding = 5,
			});

			toolBarRenderer.AddItem(indicatorLoadingToolbarItem = new ToolBarRendererLabelItem
			{
				HorizontalAligment = ToolBarRendererBaseItemHorizontalAligment.Right,
				Padding = 5,
				Height = 18,
				Text = "",
			});

			toolBarRenderer.AddItem(indicatorManagerToolbarItem = new ToolBarRendererButtonItem
			{
				GlyphFont = Resources.Fonts.ChartIconsFont12,
				Width = 20,
				Height = 20,
				Padding = 5,
				TextCorrectionY = -2,
				Mode = ToolBarRendererImageButtonItemMode.Push,
				ContentType = ToolBarRendererButtonItemContentType.TextAndGlyph,
				HorizontalAligment = ToolBarRendererBaseItemHorizontalAligment.Right,
				Glyph = "\uE900",
			});

			toolBarRenderer.AddItem(lockPanelToolbarItem = new ToolBarRendererButtonItem
			{
				Width = 20,
				Height = 20,
				Padding = 5,
				Mode = ToolBarRendererImageButtonItemMode.Push,
				HorizontalAligment = ToolBarRendererBaseItemHorizontalAligment.Right,
				Glyph = "\uE903",
				GlyphFont = Resources.Fonts.IconsFont16,
			});

			// The lock button toggles the same LockWatchlist property as the context menu item.
			addInstrumentToolbarItem.OnMouseClick += (arg) => ShowSymbolLookup();
			instrumentListToolbarItem.OnMouseClick += (arg) => ShowSaveSymbolListScreen();
			indicatorManagerToolbarItem.OnMouseClick += (arg) => ShowIndicatorManagerScreen();
			lockPanelToolbarItem.OnMouseClick += (arg) => LockWatchlist = !LockWatchlist;
		}

		/// <summary>
		/// Open indicator management window
		/// </summary>
		private void ShowIndicatorManagerScreen()
		{
			// With no indicators, the manager is skipped and the add dialog opens directly.
			if (indicatorsCalculationCache.Indicators.Count == 0)
			{
				AddIndicator();
				return;
			}

			// GetRange(53, Count - 53) takes the columns from index 53 through the last one. They
			// are ordered by display position and reduced to distinct indicator descriptions, so
			// the manager lists indicators in column order.
			IEnumerable<IndicatorDescription> AllIndicators = this.table.columns
				.GetRange(53, table.columns.Count - 52 - 1)
				.OrderBy(c => c.DisplayIndex)
				.Select(c => (c as Indicators.IndicatorColumn)?.IndicatorDescription)
				.Distinct();

			Rectangle windowRect = Window.Bounds;
			Point location = new(windowRect.Right - 210, windowRect.Top + 55);

			// The manager receives handlers that call back into AddIndicator, RemoveIndicator and
			// ShowIndicatorSettings on this panel.
			Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
			{
				Name = $"InidicatorManagerScreen",
				Parameters = new PluginParameters("PARAMETER", AllIndicators.ToList())
					.Add("WINDOW_POSITION_TYPE", NativeWindowDefaultPositionType.Mouse)
					.Add("POSITION", location)
					.Add("AddIndicatorHandler", new Action(() => { AddIndicator(); }))
					.Add("RemoveIndicatorHandler", new Action<IndicatorDescription>((desc) => { RemoveIndicator(desc); }))
					.Add("ShowSettingsHandler", new Action<IndicatorDescription>((desc) =>
					{
						IndicatorCacheItemsGroup cache = indicatorsCalculationCache.GetIndicatorGroup(desc);
						ShowIndicatorSettings(cache);
					}))
				,
			});
		}

		/// <summary>
		/// Copies RTD formula for the selected row
		/// </summary>
		/// <param name="indexColumn"> column index</param>
		private void CopyRTDFormula(int indexColumn = -1, bool includeHeaders = false)
		{
			// Nothing is copied without a selection; this applies to the "All above" entries too.
			if (this.table.SelectedItems.Count == 0)
			{
				return;
			}

			StringBuilder stringBuilder = new();
			try
			{
				string formula = (string)Application.Instance.Settings.GetSettingValue("RtdCustomFormula");
				string separator = (string)Application.Instance.Settings.GetSettingValue("RtdCustomSeparator");

				List<int> columnIndexList = new();
				// An explicit index copies that one column. An index of -1 takes every visible,
				// non-hidden column listed in ColumnsAllowedForRTD, and the final OrderBy sorts
				// them by Index.
				if (indexColumn != -1)
				{
					columnIndexList.Add(indexColumn);
				}
				else
				{
					columnIndexList.AddRange(this.table.columns
						.FindAll(c => (c.Visible && !c.Hidden) && ColumnsAllowedForRTD.Contains(c.Index))
						.OrderBy(c => c.DisplayIndex)
						.OrderBy(c => c.Index)
						.Select(c => c.Index)
						.ToList());
				}

				// The header line holds the header text of each chosen column, separated by tabs
				// and ended with CRLF.
				if (includeHeaders)
				{
					bool isNew = true;
					for (int i = 0; i < columnIndexList.Count; ++i)
					{
						int indexCol = columnIndexList[i];
						if (!isNew)
						{
							//tab
							stringBuilder.Append("\t");
						}

						stringBuilder.Append(this.table.columns[indexCol].HeaderText);

						isNew = false;
					}

					stringBuilder.Append("\r\n");
				}

				// Each selected watchlist row becomes one line ended with CRLF; a column without a
				// formula adds nothing, not even a tab.
				for (int i = 0; i < this.table.SelectedItems.Count; ++i)
				{
					if (this.table.SelectedItems[i] is WatchListTableItem tableItem)
					{
						bool isNew = true;
						for (int j = 0; j < columnIndexList.Count; ++j)
						{
							int columnIndex = columnIndexList[j];
							var rtdFormulaForColumn = GetRTDFormulaForColumn(columnIndex, tableItem.CurrentSymbol, formula, separator);
							if (!string.IsNullOrEmpty(rtdFormulaForColumn))
							{
								if (!isNew)
								{
									//tab
									stringBuilder.Append("\t");
								}

								stringBuilder.Append(rtdFormulaForColumn);
								isNew = false;
							}
						}

						stringBuilder.Append("\r\n");
					}
				}
			}
			catch (Exception ex)
			{
				// On an exception, the error is logged and whatever was built so far is still
				// placed on the clipboard.
				Core.Instance.Loggers.Log(ex, $"SymbolDetailsPanel:{nameof(CopyRTDFormula)}");
			}

			Window.ClipboardManager.SetTextToClipboard(stringBuilder.ToString());
		}

		/// <summary>
		/// Gets RTD formula for the column
		/// </summary>
		/// <param name="columnIndex">column index</param>
		/// <param name="symbol">symbol</param>
		/// <param name="formula">TradningPlatform formula</param>
		/// <param name="separator">separator</param>
		/// <returns></returns>
		private string? GetRTDFormulaForColumn(int columnIndex, Symbol symbol, string formula, string separator)
		{
			string function = null, field = null;

			// Columns 0 to 5 map to GetSymbolInfo fields and 6 to 25 to GetMarketData fields; any
			// other index leaves both null and returns null.
			switch (columnIndex)
			{
				case 0:
					function = "GetSymbolInfo";
					field = "Name";
					break;
				case 1:
					function = "GetSymbolInfo";
					field = "Description";
					break;
				case 2:
					function = "GetSymbolInfo";
					field = "SymbolType";
					break;
				case 3:
					function = "GetSymbolInfo";
					field = "ExpirationDate";
					break;
				case 4:
					function = "GetSymbolInfo";
					field = "StrikePrice";
					break;
				case 5:
					function = "GetSymbolInfo";
					field = "Exchange";
					break;
				case 6:
					function = "GetMarketData";
					field = "Last";
					break;
				case 7:
					function = "GetMarketData";
					field = "LastSize";
					break;
				case 8:
					function = "GetMarketData";
					field = "LastDateTime";
					break;
				case 9:
					function = "GetMarketData";
					field = "Bid";
					break;
				case 10:
					function = "GetMarketData";
					field = "BidSize";
					break;
				case 11:
					function = "GetMarketData";
					field = "Ask";
					break;
				case 12:
					function = "GetMarketData";
					field = "AskSize";
					break;
				case 13:
					function = "GetMarketData";
					field = "Spread";
					break;
				case 14:
					function = "GetMarketData";
					field = "SpreadPercentage";
					break;
				case 15:
					function = "GetMarketData";
					field = "Change";
					break;
				case 16:
					function = "GetMarketData";
					field = "ChangePercentage";
					break;
				case 17:
					function = "GetMarketData";
					field = "Open";
					break;
				case 18:
					function = "GetMarketData";
					field = "High";
					break;
				case 19:
					function = "GetMarketData";
					field = "Low";
					break;
				case 20:
					function = "GetMarketData";
					field = "PrevClose";
					break;
				case 21:
					function = "GetMarketData";
					field = "PrevSettlement";
					break;
				case 22:
					function = "GetMarketData";
					field = "Volume";
					break;
				case 23:
					function = "GetMarketData";
					field = "OpenInterest";
					break;
				case 24:
					function = "GetMarketData";
					field = "Trades";
					break;
				case 25:
					function = "GetMarketData";
					field = "Ticks";
					break;
				default:
					break;
			}

			if (!string.IsNullOrEmpty(function) && !string.IsNullOrEmpty(field))
			{
				// Six quoted parameters are built, with the symbol Id and its connection name
				// (empty when there is no connection) in the last three positions alongside the
				// field.
				string[] parameters = new string[]
				{
					"\"TradingPlatform\"", "\"\"", $"\"{function}\"", $"\"{symbol.Id}\"", $"\"{field}\"", $"\"{symbol.Connection?.Name ?? string.Empty}\""
				};

				// For example, with formula RTD and separator ";" the Last column yields
				// =RTD("TradingPlatform";"";"GetMarketData";"<id>";"Last";"<connection>").
				string result = $"={formula}({string.Join(separator, parameters)})";
				return result;
			}

			return null;
		}
		#region IIndicatorSupportedPlugin interface
		/// <summary>
		/// Appends the symbols of the list to the watchlist
		/// </summary>
		/// <param name="symbolList"></param>
		public void AddSymbolList(SymbolList symbolList) => AddSymbols(symbolList.Symbols.ToArray());

		/// <summary>
		/// Applies the indicator with the given settings
		/// </summary>
		/// <param name="info"></param>
		/// <param name="settings"></param>
		public void AddIndicator(IndicatorInfo info, IList<SettingItem> settings) => OnApplyIndicator(info, indicatorSettings: settings);

		#endregion

		/// <summary>
		/// Get single selected item or null if selection containes more or less than one item
		/// </summary>

		private WatchListTableItem GetSingleSelectedItem()
		{
			// Returns null for no selection, for more than one selected item, or when the single
			// item is not a WatchListTableItem.
			var selectedItems = table?.SelectedItems;
			if (selectedItems == null || selectedItems.Count != 1)
				return null;

			return selectedItems[0] as WatchListTableItem;
		}

		/// <summary>
		/// Invoked by checker for obtaining symbols used by panel
		/// </summary>
		public override IList<Symbol> GetUsedSymbols() => table.GetItems<Symbol>();

		/// <summary>
		/// Rollover on specific symbols based on map in provided parameters
		/// </summary>
		public override void Rollover(RolloverParameters parameters, CancellationToken token)
		{
			// Without a symbol map nothing happens, and rows whose symbol is not a key in the map
			// are left as they are.
			if (parameters?.SymbolsMap == null)
				return;

			foreach (var tableItem in table.GetTableItems<WatchListTableItem>())
			{
				if (parameters.SymbolsMap.TryGetValue(tableItem.CurrentSymbol, out var rolloverSymbol))
					Rollover(tableItem, rolloverSymbol);
			}
		}

		private void Rollover(WatchListTableItem tableItem, Symbol rolloverSymbol)
		{
			// The row switches to the new symbol and is repopulated, and then the indicator cache
			// drops the old symbol and registers the new one, so indicator columns follow the new
			// contract.
			Symbol oldSymbol = tableItem.CurrentSymbol;

			tableItem.CurrentSymbol = rolloverSymbol;
			tableItem.PopulateSymbol();

			indicatorsCalculationCache.RemoveSymbol(oldSymbol);
			indicatorsCalculationCache.AddSymbol(rolloverSymbol);
		}

		/// <summary>
		/// Open Save Symbol List event handler
		/// </summary>
		internal class OpenSaveSymbolListScreenHotkey : Hotkey
		{
			private const string ID = "SAVE_SYMBOL_LIST_HOTKEY";
			/// <summary>
			/// Bound to Ctrl+S; the action runs only when the sender is a Watchlist.
			/// </summary>
			public OpenSaveSymbolListScreenHotkey()
				: base(new HotkeyInformation(NativeKey.s, NativeModifierKeys.Ctrl, "Save symbol list".key(), ID))
			{ }

			public override void Action(object sender)
			{
				if (sender is not Watchlist watchList)
					return;

				watchList.ShowSaveSymbolListScreen();
			}
		}

		/// <summary>
		/// Open Add Symbol screen event handler
		/// </summary>
		internal class AddSymbolsListScreenHotkey : Hotkey
		{
			private const string ID = "ADD_SYMBOL_HOTKEY";
			/// <summary>
			/// Bound to Ctrl+1; it opens the same symbol lookup as the toolbar button.
			/// </summary>
			public AddSymbolsListScreenHotkey()
				: base(new HotkeyInformation(NativeKey.D1, NativeModifierKeys.Ctrl, "Add symbol".key(), ID))
			{ }

			public override void Action(object sender)
			{
				if (sender is not Watchlist watchList)
					return;

				watchList.ShowSymbolLookup();
			}
		}

		/// <summary>
		/// Clear Table Event handler
		/// </summary>
		internal class ClearTableHotkey : Hotkey
		{
			private const string ID = "CLEAR_WATCHLIST_TABLE_HOTKEY";
			/// <summary>
			/// Created with no key assigned; its action clears the rows through the table itself,
			/// not through ClearAllSymbols.
			/// </summary>
			public ClearTableHotkey()
				: base(new HotkeyInformation(NativeKey.None, NativeModifierKeys.None, "Clear table".key(), ID))
			{ }

			public override void Action(object sender)
			{
				if (sender is not Watchlist watchList)
					return;

				watchList.table.ClearAll();
			}
		}

		/// <summary>
		/// Clear Comments (from Comment column) event handler
		/// </summary>
		internal class ClearCommentsHotkey : Hotkey
		{
			private const string ID = "CLEAR_WATCHLIST_COMMENTS_HOTKEY";
			/// <summary>
			/// Created with no key assigned; its action empties every stored comment through
			/// ClearAllComments.
			/// </summary>
			public ClearCommentsHotkey()
				: base(new HotkeyInformation(NativeKey.None, NativeModifierKeys.None, "Clear comments".key(), ID))
			{ }

			public override void Action(object sender)
			{
				if (sender is not Watchlist watchList)
					return;

				watchList.ClearAllComments();
			}
		}

		/// <summary>
		/// Enable Filter event handler
		/// </summary>
		internal class EnableFilterHotkey : Hotkey
		{
			private const string ID = "ENABLE_FILTER_COMMENTS_HOTKEY";
			public EnableFilterHotkey()
				: base(new HotkeyInformation(NativeKey.None, NativeModifierKeys.None, "Enable filter".key(), ID))
			{ }

			public override void Action(object sender)
			{
				if (sender is not Watchlist panel)
					return;

				// Flips Enabled on each filter alert and leaves other alerts untouched, then
				// assigns the list back through TableAlertsData so the change is stored.
				List<AlertData> alerts = panel.TableAlertsData.Select(a =>
				{
					if (a.FilterAlert)
					{
						a.Enabled = !a.Enabled;
					}

					return a;

				}).ToList();

				panel.TableAlertsData = alerts;
			}
		}
	}
}
