/*
 * Symbol lookup window that builds a tree of symbols from the selected connections and returns the
 * chosen symbols to a caller's callback. Search text is debounced by 500 ms and then PopulateTree
 * rebuilds the tree. For each connection a background task matches symbols by name, applies the
 * type and exchange selectors, and hands them to PopulateSymbols, which arranges exchange, type,
 * group and underlier nodes. Underlier and series nodes load their children lazily through a
 * loading placeholder and IExpandActionNode. Favorites, recents and the details-panel flag are
 * static and kept through GeneralSettings. An embedded symbol details plugin, opened once the
 * plugin is loaded, shows the selected symbol beside the tree.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Native;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins;
using static TradingPlatform.PresentationLayer.Plugins.Resources;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using TradingPlatform.PresentationLayer.Renderers.GDI.Tree;
using SymbolsLookupPlugin.ViewControllers;

namespace SymbolsLookupPlugin
{
	public class SymbolsLookupPlugin : Plugin
	{
		/// <summary>
		/// Height of one toolbar row. The tree's top margin is one row, or two when the filter
		/// panel is shown (30 or 60).
		/// </summary>
		private const int FILETER_BUTTONS_PANEL_HEIGHT = 30;
		private const int FOOTER_HEIGHT = 30;
		/// <summary>
		/// Window widths without and with the details panel. DefaultSize and IsSymbolDetailsVisible
		/// switch between them.
		/// </summary>
		private const int DEFAULT_PANEL_WIDTH = 331;
		private const int FULL_PANEL_WIDTH = 659;

		/// <summary>
		/// Element ids and a CSS class in the window's HTML, used with Browser.UpdateHtml and
		/// AddEventHandler.
		/// </summary>
		private const string SEARCH_INPUT_TEXT = "search_input_text";
		private const string FILTER_BUTTONS_PANEL = "filter_buttons_panel";
		private const string TOOLBAR_ID = "toolbar";
		private const string CSS_CLASS_DOUBLE = "double";

		/// <summary>
		/// Tag of the placeholder child. NodeAfterCollapseChanged calls OnNodeExpanded only for a
		/// node that still has a child with this tag.
		/// </summary>
		private const string LOADING = "Loading";
		private const string NO_SYMBOLS = "No symbols";
		/// <summary>
		/// Tags of the top-level Favorites and Recent nodes. The context menu finds these nodes by
		/// tag, and Enter leaves them out of its candidate leaves.
		/// </summary>
		private const string FAVORITES = "Favorites";
		private const string RECENT = "Recent";

		/// <summary>
		/// Recent symbols list is trimmed to this many entries after each insert.
		/// </summary>
		private const int MAXIMUM_COUNT_RECENT_SYMBOLS = 10;

		/// <summary>
		/// Static so the choice is kept across instances and sessions: GeneralSettings persists it,
		/// DefaultSize reads it, and EmbedLookup applies it.
		/// </summary>
		private static bool isSymbolDetailsVisibleStatic = false;

		/// <summary>
		/// Static lists shared by every instance of this plugin and its subclasses. The context
		/// menu and UpdateRecentSymbols change them in place, and the GeneralSettings setter
		/// replaces them.
		/// </summary>
		private static SymbolsCollection recentSymbols = new SymbolsCollection();
		private static SymbolsCollection favoriteSymbols = new SymbolsCollection();

		/// <summary>
		/// Created in Initialize and set to null in Dispose, so later handlers test it for null.
		/// </summary>
		protected Tree LookUpTree;
		private ButtonViewController treeCollapseAllButton;
		private ButtonViewController treeExpandExchangesButton;
		private ButtonViewController treeExpandTypesButton;
		private ButtonViewController symbolDetailsButton;
		private bool isSymbolDetailsVisible;

		/// <summary>
		/// Taken from the "CALLBACK" parameter; it receives a distinct list of the applied symbols.
		/// </summary>
		private Action<IList<Symbol>> callbackSelectedSymbol;
		private SelectionMode selectionMode;

		/// <summary>
		/// True when more than one connection is connected. It forces a node per connection even
		/// when only one connection is selected.
		/// </summary>
		private bool useConnectionNames;
		private bool addHistoricaSymbols;

		/// <summary>
		/// One cancellation source per connection id, so a new search for a connection cancels and
		/// disposes that connection's previous one.
		/// </summary>
		private Dictionary<string, CancellationTokenSource> searchSymbolCancellationTokenSourcesForConnectionId;

		/// <summary>
		/// Debounce source for RequestSearch; each new keystroke cancels the pending delay.
		/// </summary>
		private CancellationTokenSource searchDelayCancelationSource;
		/// <summary>
		/// Current search text, read by every tree-building method. PopulteSymbolsForConnection
		/// copies it into a local before its background task starts.
		/// </summary>
		private string filterSymbolsText;

		private FilterConnectionsButtonViewController connectionSelectorViewController;
		private FilterExchangesButtonViewController exchangeSelectorViewController;
		protected FilterSymbolTypesButtonViewController symbolTypeSelectorViewController;

		private bool showFilterPanel;

		/// <summary>
		/// Assigned by EmbedLookup when the open command answers, and null until then.
		/// </summary>
		protected IPlugin SymbolDetailsPlugin;

		public static PluginInfo GetInfo()
		{
			// A single window per platform that is hidden rather than destroyed and opens in the
			// screen centre.
			return new PluginInfo
			{
				Name = "SymbolsLookupPlugin",
				Title = "Symbol lookup".key(),
				HelpURL = @"https://help.mitano.com/getting-started/instruments-lookup",
				WindowParameters = new NativeWindowParameters(NativeWindowParameters.Screen)
				{
					AllowsTransparency = true,
					WindowBehavior = NativeWindowBehavior.Single, // Only one per platform
					CachingBehavior = CachingBehavior.Visibility,
					WindowDefaultPositionType = NativeWindowDefaultPositionType.CenterScreen,
					ShowInTaskbar = false,
					HeaderVisible = false
				},
			};
		}

		public static IList<SettingItem> GeneralSettings
		{
			get
			{
				// Each symbol is stored as a SettingItemSymbol named by its Id.
				List<SettingItem> favoriteSymbolList = favoriteSymbols.Select(s => new SettingItemSymbol(s.Id, s)).ToList<SettingItem>();
				List<SettingItem> recentSymbolList = recentSymbols.Select(s => new SettingItemSymbol(s.Id, s)).ToList<SettingItem>();

				return new List<SettingItem>()
				{
					new SettingItemBoolean(nameof(IsSymbolDetailsVisible), isSymbolDetailsVisibleStatic) { VisibilityMode = VisibilityMode.Restricted },
					new SettingItemGroup("FavoriteSymbols", favoriteSymbolList) { VisibilityMode = VisibilityMode.Restricted },
					new SettingItemGroup("RecentSymbols", recentSymbolList) { VisibilityMode = VisibilityMode.Restricted },
				};
			}
			set
			{
				// Only keys that are present are applied, so a missing key keeps the current
				// static value.
				var settings = new SettingsHolder(value);

				if (settings.TryGetValue(nameof(IsSymbolDetailsVisible), out var si))
					isSymbolDetailsVisibleStatic = (bool)si.Value;

				if (settings.TryGetValue("FavoriteSymbols", out var fav) && fav.Value is IList<SettingItem> favoriteSymbolList)
					favoriteSymbols = new SymbolsCollection(favoriteSymbolList.Select(si => si.Value as Symbol));

				if (settings.TryGetValue("RecentSymbols", out var rec) && rec.Value is IList<SettingItem> recentSymbolList)
					recentSymbols = new SymbolsCollection(recentSymbolList.Select(si => si.Value as Symbol));
			}
		}

		/// <summary>
		/// Width follows the persisted details flag, 659 with the panel and 331 without; height is
		/// fixed at 475.
		/// </summary>
		public override Size DefaultSize => new Size(isSymbolDetailsVisibleStatic ? FULL_PANEL_WIDTH : DEFAULT_PANEL_WIDTH, 475);

		private bool IsSymbolDetailsVisible
		{
			get => isSymbolDetailsVisible;
			// symbolDetailsButton must already exist, so this can only run after Initialize. The
			// button's Checked state is updated before UpdatePanelWidth runs because that method
			// reads it.
			set
			{
				isSymbolDetailsVisible = value;

				symbolDetailsButton.Checked = value;
				isSymbolDetailsVisibleStatic = value;

				this.Window.Invoke(() =>
				{
					if (this?.SymbolDetailsPlugin != null)
					{
						this.SymbolDetailsPlugin.Window.Layout.Visible = value;
					}

					this.UpdatePanelWidth();

					Rectangle bounds = this.Window.Bounds;
					// Only the width changes: position and height are kept, and the width becomes
					// 659 or 331.
					this.Window.Bounds = new Rectangle(bounds.X, bounds.Y, isSymbolDetailsVisible ? FULL_PANEL_WIDTH : DEFAULT_PANEL_WIDTH, bounds.Height);

					this.OnLayoutUpdated();
				});
			}
		}

		private SelectionMode SelectionMode
		{
			get => this.selectionMode;
			// Both modes hide the header. Only the tree's selection type differs, and Multiple
			// selection also allows the Apply button. LookUpTree must exist first.
			set
			{
				this.selectionMode = value;

				if (this.selectionMode == SelectionMode.Multiple)
				{
					this.HeaderVisible = false;
					this.LookUpTree.SelectionType = TreeSelectionMode.Multiple;
				}
				else
				{
					this.HeaderVisible = false;
					this.LookUpTree.SelectionType = TreeSelectionMode.Row;
				}
			}
		}

		private SymbolLookupViewControllerFiltration Filtration
		{
			// Write-only; pushes the same filtration, or null to clear it, to every selector that
			// has been created.
			set
			{
				if (this.symbolTypeSelectorViewController != null)
				{
					this.symbolTypeSelectorViewController.Filtration = value;
				}

				if (this.connectionSelectorViewController != null)
				{
					this.connectionSelectorViewController.Filtration = value;
				}

				if (this.exchangeSelectorViewController != null)
				{
					this.exchangeSelectorViewController.Filtration = value;
				}
			}
		}

		public bool ShowFilterPanel
		{
			get => this.showFilterPanel;
			// The HTML classes change at once. The layout pass runs on the window thread so the
			// tree's top margin picks up the extra row.
			set
			{
				this.showFilterPanel = value;

				this.UpdateFilterPanelState();

				this.Window.Invoke(() =>
				{
					this.OnLayoutUpdated();
				});
			}
		}

		#region Colors

		private Color ForexColor
		{
			get;
			set;
		}

		private Color CFDColor
		{
			get;
			set;
		}

		private Color EquityColor
		{
			get;
			set;
		}

		private Color FutureColor
		{
			get;
			set;
		}

		private Color OptionColor
		{
			get;
			set;
		}

		private Color IndexColor
		{
			get;
			set;
		}

		private Color SpotColor
		{
			get;
			set;
		}

		#endregion

		#region Public methods

		public override void Initialize()
		{
			base.Initialize();

			// Created first because Dispose and PopulteSymbolsForConnection use this dictionary.
			this.searchSymbolCancellationTokenSourcesForConnectionId = new Dictionary<string, CancellationTokenSource>();

			// Colours used for the type-node glyph brushes in GetSymbolTypeNodeColor.
			this.ForexColor = Color.FromArgb(128, 158, 253);
			this.CFDColor = Color.FromArgb(144, 105, 219);
			this.EquityColor = Color.FromArgb(224, 118, 105);
			this.FutureColor = Color.FromArgb(232, 171, 77);
			this.OptionColor = Color.FromArgb(218, 218, 218);
			this.IndexColor = Color.FromArgb(228, 105, 53);
			this.SpotColor = Color.FromArgb(8, 147, 139);

			this.LookUpTree = new Tree(this.Window);

			this.LookUpTree.NodeDoubleClick += this.Tree_NodeDoubleClick;
			this.LookUpTree.SelectionChanged += this.LookUpTree_SelectionChanged;

			this.LookUpTree.ApplyButtonClick += this.LookUpTree_ApplyButtonClick;
			this.LookUpTree.NodeAfterCollapseChanged += LookUpTree_NodeAfterCollapseChanged;
			this.LookUpTree.NodeAfterTextClicked += LookUpTree_NodeAfterTextClicked;
			// The Apply button shows only in Multiple mode, and only when the current selection
			// resolves to at least one symbol.
			this.LookUpTree.ApplyButtonVisible = () =>
			{
				return this.LookUpTree.SelectionType == TreeSelectionMode.Multiple && this.LookUpTree.SelectedNodes.Any() && this.GetSelectedSymbols().Any();
			};

			// The "value" argument makes the input's current text arrive as args in
			// OnFilterTextChanged on every keystroke.
			this.Window.Browser.AddEventHandler(SEARCH_INPUT_TEXT, "oninput", this.OnFilterTextChanged, true, "value");

			this.connectionSelectorViewController = new FilterConnectionsButtonViewController(this.Window.Browser, "connections_selector") { OwnerPlugin = this };
			this.connectionSelectorViewController.Initialize();
			// A connection change goes to a handler that repopulates the exchange and type
			// selectors before searching; the other two selectors only trigger a search.
			this.connectionSelectorViewController.AplyFiltration += this.SymbolSearchFilterAplyConnectionFiltration;

			// The delegate reads the connection selector's current selection each time it is
			// called, so the connection selector is created before the exchange and type
			// selectors.
			this.exchangeSelectorViewController = new FilterExchangesButtonViewController(this.Window.Browser, "exchanges_selector", () => this.connectionSelectorViewController.SelectedConnections) { OwnerPlugin = this };
			this.exchangeSelectorViewController.Initialize();
			this.exchangeSelectorViewController.AplyFiltration += this.SymbolSearchFilterAplyFiltration;

			this.symbolTypeSelectorViewController = new FilterSymbolTypesButtonViewController(this.Window.Browser, "symbol_types_selector", () => this.connectionSelectorViewController.SelectedConnections) { OwnerPlugin = this };
			this.symbolTypeSelectorViewController.Initialize();
			this.symbolTypeSelectorViewController.AplyFiltration += this.SymbolSearchFilterAplyFiltration;

			this.treeCollapseAllButton = new ButtonViewController(this.Window.Browser, "collapse_all");
			this.treeCollapseAllButton.Initialize();
			this.treeCollapseAllButton.Click += OnCollapseAllClick;

			this.treeExpandExchangesButton = new ButtonViewController(this.Window.Browser, "expand_exchanges");
			this.treeExpandExchangesButton.Initialize();
			this.treeExpandExchangesButton.Click += OnExpandExchangesClick;

			this.treeExpandTypesButton = new ButtonViewController(this.Window.Browser, "expand_types");
			this.treeExpandTypesButton.Initialize();
			this.treeExpandTypesButton.Click += OnExpandTypes;

			this.symbolDetailsButton = new ButtonViewController(this.Window.Browser, "symbolDetails");
			this.symbolDetailsButton.Initialize();
			this.symbolDetailsButton.Click += this.SymbolDetailsButton_Click;

			// Localize sets the tooltips on the buttons above, so it must run after they are
			// created.
			Localize();
		}

		public override void Populate(PluginParameters args = null)
		{
			// The plugin was opened
			if (args != null)
			{
				// The as cast leaves the callback null when the parameter is missing or of another
				// delegate type; AplySymbolSelection then only closes the window.
				callbackSelectedSymbol = args.GetParam("CALLBACK") as Action<IList<Symbol>>;

				this.InitSearchRequest(args.GetParam("SearchRequest") as string ?? string.Empty);

				// A missing or non-SelectionMode parameter gives null, and GetValueOrDefault turns
				// it into the enum's default value.
				this.SelectionMode = (args.GetParam("SelectionMode") as SelectionMode?).GetValueOrDefault();

				if (args.GetParam(nameof(Filtration)) is SymbolLookupViewControllerFiltration syml)
				{
					this.Filtration = syml;
				}
				else
				{
					this.Filtration = null;
				}

				this.addHistoricaSymbols = (args?.GetParam("AddHistoricaSymbols") as bool?) ?? false;
			}

			// Called again here so that a window reopened without arguments also gets the panel
			// classes right.
			this.UpdateFilterPanelState();

			// If we have less than 2 Connections we will not use Connection Names
			IEnumerable<Connection> activeConnections = Core.Instance.Connections.All.Where(x => x.State == ConnectionState.Connected);
			this.useConnectionNames = activeConnections != null && activeConnections.Count() > 1;

			// The connection selector is populated first because the exchange and type selectors
			// list items for its selected connections.
			this.connectionSelectorViewController.Populate();
			this.exchangeSelectorViewController.Populate();
			this.symbolTypeSelectorViewController.Populate();
			this.UpdateFilterButtonVisibility();

			// The tree is rebuilt only after the selectors are populated, since
			// PopulateConnectionsNodes reads their selections.
			this.PopulateTree();

			this.symbolDetailsButton.Populate();

			if (this.SymbolDetailsPlugin is ICurrentSymbol csPlug)
			{
				// The button mirrors the embedded panel's actual visibility. A passed "SYMBOL" is
				// looked up again through Core.GetSymbol from its info before it is shown in the
				// panel.
				this.symbolDetailsButton.Checked = this.SymbolDetailsPlugin.Window.Layout.Visible;

				if (args != null)
				{
					if (args.GetParam("SYMBOL") is Symbol s)
					{
						csPlug.CurrentSymbol = Core.Instance.GetSymbol(s.CreateInfo());
					}
				}
			}

			this.UpdatePanelWidth();

			this.Window.Browser.UpdateHtml(SEARCH_INPUT_TEXT, HtmlAction.Focus, null);
		}

		protected override void OnLayoutUpdated()
		{
			base.OnLayoutUpdated();

			if (this.LookUpTree != null)
			{
				// The tree has a fixed width of 322 (331 − 9) on the left. Its top margin is the
				// toolbar plus the filter row when shown, and its bottom margin is the footer.
				this.LookUpTree.Layout.Width = 331 - 9;
				this.LookUpTree.Layout.HorizontalAlignment = NativeHorizontalAlignment.Left;
				this.LookUpTree.Layout.Margin = this.NonClientMargin.Add(left: 0, top: FILETER_BUTTONS_PANEL_HEIGHT + (this.ShowFilterPanel ? FILETER_BUTTONS_PANEL_HEIGHT : 0), right: 0, bottom: FOOTER_HEIGHT);
			}
			if (this.SymbolDetailsPlugin != null)
			{
				// The details panel starts 327 from the left and is 328 wide, so it ends at 655
				// inside the 659 full width.
				this.SymbolDetailsPlugin.Window.Layout.Margin = this.NonClientMargin.Add(left: 327, top: FOOTER_HEIGHT, right: 3, bottom: FOOTER_HEIGHT);
				this.SymbolDetailsPlugin.Window.Layout.HorizontalAlignment = NativeHorizontalAlignment.Left;
				this.SymbolDetailsPlugin.Window.Layout.Width = 328;
			}
		}

		/// <summary>
		/// Each node is resolved through GetSelectedSymbol. Returning false when nothing resolves
		/// lets OnKeyDown leave the Enter key unhandled. For example, double-clicking a group node
		/// in Single mode yields no symbols.
		/// </summary>
		protected virtual bool AplySymbolSelection(IEnumerable<TreeNode> nodes)
		{
			List<Symbol> symbolList = new List<Symbol>();

			foreach (TreeNode node in nodes)
			{
				symbolList.AddRange(this.GetSelectedSymbol(node));
			}

			if (symbolList.Any())
			{
				this.AplySymbolSelection(symbolList);
				return true;
			}

			return false;
		}

		public override void Dispose()
		{
			// Pending searches are cancelled before the tree they fill is disposed; the background
			// tasks check their tokens before touching nodes.
			if (this.searchDelayCancelationSource != null)
			{
				this.searchDelayCancelationSource.Cancel();
				this.searchDelayCancelationSource.Dispose();
				this.searchDelayCancelationSource = null;
			}

			foreach (CancellationTokenSource cts in this.searchSymbolCancellationTokenSourcesForConnectionId.Values)
			{
				cts.Cancel();
				cts.Dispose();
			}
			this.searchSymbolCancellationTokenSourcesForConnectionId.Clear();

			if (this.LookUpTree != null)
			{
				this.LookUpTree.NodeDoubleClick -= this.Tree_NodeDoubleClick;
				this.LookUpTree.SelectionChanged -= this.LookUpTree_SelectionChanged;

				this.LookUpTree.ApplyButtonClick -= this.LookUpTree_ApplyButtonClick;
				this.LookUpTree.NodeAfterCollapseChanged -= LookUpTree_NodeAfterCollapseChanged;
				this.LookUpTree.NodeAfterTextClicked -= LookUpTree_NodeAfterTextClicked;
				this.LookUpTree.ApplyButtonVisible = null;

				this.LookUpTree.Dispose();
				this.LookUpTree = null;
			}

			if (this.symbolDetailsButton != null)
			{
				this.symbolDetailsButton.Click -= this.SymbolDetailsButton_Click;

				this.symbolDetailsButton.Dispose();
			}

			if (this.treeCollapseAllButton != null)
			{
				this.treeCollapseAllButton.Click -= OnCollapseAllClick;
				this.treeCollapseAllButton.Dispose();
			}

			if (this.treeExpandExchangesButton != null)
			{
				this.treeExpandExchangesButton.Click -= OnExpandExchangesClick;
				this.treeExpandExchangesButton.Dispose();
			}

			if (this.treeExpandTypesButton != null)
			{
				this.treeExpandTypesButton.Click -= OnExpandTypes;
				this.treeExpandTypesButton.Dispose();
			}

			if (this.connectionSelectorViewController != null)
			{
				this.connectionSelectorViewController.AplyFiltration -= this.SymbolSearchFilterAplyFiltration;
				this.connectionSelectorViewController.Dispose();
			}

			if (this.exchangeSelectorViewController != null)
			{
				this.exchangeSelectorViewController.AplyFiltration -= this.SymbolSearchFilterAplyFiltration;
				this.exchangeSelectorViewController.Dispose();
			}

			if (this.symbolTypeSelectorViewController != null)
			{
				this.symbolTypeSelectorViewController.AplyFiltration -= this.SymbolSearchFilterAplyFiltration;
				this.symbolTypeSelectorViewController.Dispose();
			}

			base.Dispose();
		}

		public override void Localize()
		{
			base.Localize();

			// The "window_title" element shows the localized "Close" text.
			this.Window.Browser.UpdateHtml("window_title", HtmlAction.SetText, @"Close".loc());

			this.Window.Browser.UpdateHtml(SEARCH_INPUT_TEXT, HtmlAction.SetPlaceholder, @"Search".loc());

			this.treeCollapseAllButton.Tooltip = "Collapse all".loc();
			this.treeExpandExchangesButton.Tooltip = "Expand head node".loc();
			this.treeExpandTypesButton.Tooltip = "Expand first child node".loc();
		}

		#endregion

		#region Tree methods

		/// <summary>
		/// Rebuilds the whole tree with drawing suspended. It is called from Populate, from
		/// connection state changes and from the debounced search task on a pool thread.
		/// </summary>
		private void PopulateTree()
		{
			this.LookUpTree.SuspendDrawing = true;

			this.LookUpTree.Nodes.Clear();
			this.PopulateConnectionsNodes(this.LookUpTree);

			this.LookUpTree.SuspendDrawing = false;
			this.LookUpTree.RedrawBuffer();
		}

		/// <summary>
		/// Returns null when the Synthetic type is not selected or no synthetic matches. Any
		/// non-empty filter applies, case-insensitively, with no minimum length.
		/// </summary>
		private TreeNode CreateSyntheticsNode()
		{
			if (!this.symbolTypeSelectorViewController.SelectedSymbolTypes.Contains(SymbolType.Synthetic))
			{
				return null;
			}

			TreeNode syntheticsNode = new("Synthetics");
			Dictionary<string, TreeNode> groupNodes = new Dictionary<string, TreeNode>();

			var nameFilter = this.filterSymbolsText;

			for (int i = 0; i < Core.Instance.Synthetics.Count; i++)
			{
				if (!string.IsNullOrEmpty(nameFilter) && !Core.Instance.Synthetics[i].Name.Contains(nameFilter, StringComparison.InvariantCultureIgnoreCase))
					continue;

				Synthetic synthetic = Core.Instance.Synthetics[i];

				if (synthetic.Group is { } groupSymbols)
				{
					// Groups are keyed by GroupName, so two groups that share a name end up in one
					// node.
					if (!groupNodes.TryGetValue(groupSymbols.GroupName, out var groupNode))
					{
						groupNodes[groupSymbols.GroupName] = groupNode = new TreeNode(groupSymbols.GroupName);
						syntheticsNode.Nodes.Add(groupNode);
					}

					groupNode.Nodes.Add(new SymbolTreeNode(synthetic));
				}
				else
				{
					syntheticsNode.Nodes.Add(new SymbolTreeNode(synthetic));
				}
			}

			groupNodes.Clear();

			if (syntheticsNode.HasChildNodes)
				return syntheticsNode;

			return null;
		}

		/// <summary>
		/// Returns null unless the caller passed "AddHistoricaSymbols" as true, or when no
		/// historical symbol matches the filter.
		/// </summary>
		private TreeNode CreateHistoricalSymbolsNode()
		{
			if (!this.addHistoricaSymbols)
			{
				return null;
			}

			TreeNode historicalSymbolsNode = new("Historical symbols");

			var nameFilter = this.filterSymbolsText;

			for (int i = 0; i < Core.Instance.HistoricalSymbols.Count; i++)
			{
				HistoricalSymbol historicalSymbol = Core.Instance.HistoricalSymbols[i];

				if (string.IsNullOrEmpty(nameFilter) || historicalSymbol.Name.Contains(nameFilter, StringComparison.InvariantCultureIgnoreCase))
				{
					historicalSymbolsNode.Nodes.Add(new SymbolTreeNode(historicalSymbol));
				}
			}

			if (historicalSymbolsNode.HasChildNodes)
				return historicalSymbolsNode;

			return null;
		}

		// This method take cares of nodes that should be visible just in first level of Connection nodes
		private IEnumerable<TreeNode> GetAdditionalNodes()
		{
			// Synthetics come before historical symbols, and each is left out when its builder
			// returns null.
			var list = new List<TreeNode>();

			var synNode = this.CreateSyntheticsNode();

			if (synNode != null)
				list.Add(synNode);

			var histNode = this.CreateHistoricalSymbolsNode();

			if (histNode != null)
				list.Add(histNode);

			return list;
		}

		/// <summary>
		/// The node is always returned, even when empty, so the "Add to favorites" action can find
		/// it by tag and make it visible. The filter compares lower-cased names, and only symbols
		/// in the Fine state are kept.
		/// </summary>
		private TreeNode CreateFavoriteNode()
		{
			var syms = favoriteSymbols.ToList();

			if (!string.IsNullOrEmpty(this.filterSymbolsText))
				syms = syms.Where(s => s.Name.ToLower().Contains(this.filterSymbolsText.ToLower())).ToList();

			syms = syms.Where(s => s.State == BusinessObjectState.Fine).ToList();

			// SortIndex is -50 here and -30 on Recent, while Forex and Crypto connection nodes use
			// -20 and -10.
			var node = new TreeNode("Favorite symbols") { Tag = FAVORITES, Visible = syms.Any(), SortIndex = -50 };

			foreach (var s in syms)
			{
				node.Nodes.Add(new SymbolTreeNode(s) { SymbolDescription = s.Connection?.Name });
			}

			return node;
		}

		/// <summary>
		/// Built in the same way as the Favorites node: lower-cased filter, Fine state only, and
		/// always returned so the context menu can find it.
		/// </summary>
		private TreeNode CreateRecentNode()
		{
			var syms = recentSymbols.ToList();

			if (!string.IsNullOrEmpty(this.filterSymbolsText))
				syms = syms.Where(s => s.Name.ToLower().Contains(this.filterSymbolsText.ToLower())).ToList();

			syms = syms.Where(s => s.State == BusinessObjectState.Fine).ToList();

			var node = new TreeNode("Recent symbols") { Tag = RECENT, Visible = syms.Any(), SortIndex = -30 };

			foreach (var symbol in syms)
			{
				node.Nodes.Add(new SymbolTreeNode(symbol) { SymbolDescription = symbol.Connection?.Name });
			}

			return node;
		}

		private void PopulateConnectionsNodes(IHaveNodes parentNode)
		{
			var nameFilter = this.filterSymbolsText;

			var selectedConnections = this.connectionSelectorViewController.SelectedConnections;

			// With no connection selected, only the historical node can appear; otherwise a single
			// untagged "No symbols to display" node is shown.
			if (selectedConnections.Count == 0)
			{
				var histNode = this.CreateHistoricalSymbolsNode();
				if (histNode != null)
					parentNode.Nodes.Add(histNode);

				if (!parentNode.Nodes.Any())
				{
					var dumb = new TreeNode("No symbols to display".key());
					parentNode.Nodes.Add(dumb);
				}

				return;
			}

			// A node is added per connection when more than one connection is selected, or when
			// several are connected even if only one is selected. For example, two connected
			// connections with one selected still produce a connection node.
			if (selectedConnections.Count > 1 || this.useConnectionNames)
			{
				foreach (var connection in selectedConnections)
				{
					this.PopulateConnectionNode(parentNode, connection);
				}

				// Only add Favorite & Recent once, as they are always mixed
				parentNode.Nodes.Add(this.CreateFavoriteNode());
				parentNode.Nodes.Add(this.CreateRecentNode());

				// The top level is sorted before the synthetic and historical nodes are appended,
				// so they start after the connection, Favorites and Recent nodes.
				TreeRecurciveSort(parentNode);
				parentNode.Nodes.AddRange(this.GetAdditionalNodes());
			}
			else
			{
				var connection = selectedConnections.First();
				// With a single connection, its symbols go straight under the tree root together
				// with the Favorites, Recent and additional nodes.
				this.PopulteSymbolsForConnection(parentNode, connection, this.GetAdditionalNodes(), this.CreateFavoriteNode(), this.CreateRecentNode());
			}

			if (string.IsNullOrEmpty(nameFilter))
			{
				// Without search text, the tree opens two levels deep when the connection filter
				// menu has more than one item. Otherwise, or when the menu is null, it opens one
				// level.
				ExpandForLevel(this.connectionSelectorViewController?.filterMenu?.Items.Count > 1 ? 2 : 1);
			}
		}

		private void PopulateConnectionNode(IHaveNodes parentNode, Connection connection)
		{
			var connectionNode = new TreeNode(connection.Name)
			{
				Tag = connection.Id
			};

			// Crypto gets SortIndex -10 and Forex -20; other connection types keep the default.
			if (connection.Type == ConnectionType.Crypto)
			{
				connectionNode.SortIndex = -10;
			}

			if (connection.Type == ConnectionType.Forex)
			{
				connectionNode.SortIndex = -20;
			}

			parentNode.Nodes.Add(connectionNode);
			// The node is added before its symbols are requested, so its loading child is visible
			// while the search runs.
			this.PopulteSymbolsForConnection(connectionNode, connection);
		}

		/// <summary>
		/// First fills parentNode synchronously with a loading child plus the Favorites, Recent and
		/// additional nodes, in that order. It then replaces any running search for the same
		/// connection with a new background one. If that task returns early, the nodes placed here
		/// stay as they are.
		/// </summary>
		private void PopulteSymbolsForConnection(IHaveNodes parentNode, Connection connection,
			IEnumerable<TreeNode> additionalNodes = null, TreeNode favoriteNode = null, TreeNode recentNode = null)
		{
			this.LookUpTree.SuspendDrawing = true;

			parentNode.Nodes.Clear();
			parentNode.Nodes.Add(CreateLoadingNode());
			if (favoriteNode != null)
				parentNode.Nodes.Add(favoriteNode);
			if (recentNode != null)
				parentNode.Nodes.Add(recentNode);
			if (additionalNodes != null)
				parentNode.Nodes.AddRange(additionalNodes);

			this.LookUpTree.SuspendDrawing = false;
			this.LookUpTree.RedrawBuffer();

			// Only one search per connection id is alive at a time; the previous one is cancelled
			// and disposed before a new source is stored.
			if (this.searchSymbolCancellationTokenSourcesForConnectionId.TryGetValue(connection.Id, out CancellationTokenSource oldCts))
			{
				oldCts.Cancel();
				oldCts.Dispose();
			}

			CancellationTokenSource cts = new CancellationTokenSource();
			this.searchSymbolCancellationTokenSourcesForConnectionId[connection.Id] = cts;

			CancellationToken token = cts.Token;

			var nameFilter = this.filterSymbolsText;

			Task.Factory.StartNew(() =>
			{
				// Passing cts.Token to StartNew also means a search cancelled before it starts
				// never runs.
				if (token.IsCancellationRequested || !connection.IsConnected)
					return;

				// symbol search pattern
				if (string.IsNullOrEmpty(nameFilter) || nameFilter.Length < 3)
					return;

				IEnumerable<Symbol> symbolsForConnectionTask = connection.Symbols.FindByPattern(s => s.Name.Contains(nameFilter, StringComparison.InvariantCultureIgnoreCase) && s.State == BusinessObjectState.Fine, token);

				if (token.IsCancellationRequested)
					return;

				this.LookUpTree.SuspendDrawing = true;

				// Clearing removes the loading child. Favorites and Recent are added back first,
				// and the additional nodes last.
				parentNode.Nodes.Clear();
				if (favoriteNode != null)
					parentNode.Nodes.Add(favoriteNode);
				if (recentNode != null)
					parentNode.Nodes.Add(recentNode);

				// certain symbol type filtration
				symbolsForConnectionTask = symbolsForConnectionTask.Where(s => this.symbolTypeSelectorViewController.SelectedSymbolTypes.Contains(s.SymbolType));

				// certain exchange filtration
				symbolsForConnectionTask = symbolsForConnectionTask.Where(s => s.Exchange != null && this.exchangeSelectorViewController.SelectedExchanges.Contains(s.Exchange.ExchangeName) || s.Exchange == null);

				// Exchange nodes are added only when more or fewer than one exchange is selected,
				// and type nodes likewise. For example, a single selected exchange puts type nodes
				// straight under the parent. isSearch is always true here.
				this.PopulateSymbols(parentNode, symbolsForConnectionTask, this.exchangeSelectorViewController.SelectedExchanges.Count != 1, this.symbolTypeSelectorViewController.SelectedSymbolTypes.Count != 1, true);
				if (additionalNodes != null)
					parentNode.Nodes.AddRange(additionalNodes);

				this.LookUpTree.SuspendDrawing = false;
				this.LookUpTree.RedrawBuffer();
			}, cts.Token);
		}

		/// <summary>
		/// Arranges symbols under exchange, then type, then group or underlier nodes, adding each
		/// node once by looking up its tag. Futures are grouped by Root, and spot-like symbols may
		/// also get futures and option underlier entries. Every underlier node is populated after
		/// the loop, and the whole subtree is then sorted.
		/// </summary>
		protected virtual void PopulateSymbols(IHaveNodes parentNode, IEnumerable<Symbol> symbols, bool addExcahngeNode, bool addSymbolTypeNode, bool isSearch)
		{
			List<UnderlierNode> underlierNodes = new List<UnderlierNode>();

			// Derivative symbols that have an underlier are grouped by that underlier up front, so
			// the options branch can attach each underlier's derivatives. ToArray evaluates the
			// filtered input only once for this grouping.
			var symbolsWithUnderliers = symbols.Where(s => s.Underlier != null).Where(s => s.SymbolType == SymbolType.Derivative).GroupBy(s => s.Underlier).ToArray();

			foreach (var symbol in symbols)
			{
				// option symbols are not listed directly
				if (symbol.SymbolType == SymbolType.Option)
					continue;

				// futures with an underlier are skipped
				if (symbol.SymbolType == SymbolType.Derivative || symbol.SymbolType == SymbolType.Future)
				{
					if (symbol.Underlier != null)
						// skip child symbols, they are processed together with the underlier symbol
						continue;
				}

				// With the flag off, symbols go directly under parentNode and a symbol without an
				// exchange is not skipped. With it on, GetOrAddExchangeNode returns null for such
				// a symbol and the symbol is skipped.
				IHaveNodes exchangeNode = addExcahngeNode ? this.GetOrAddExchangeNode(symbol, parentNode) : parentNode;

				if (exchangeNode == null)
					continue;

				IHaveNodes symbolTypeNode = addSymbolTypeNode ? this.GetOrAddSymbolTypeNode(symbol.SymbolType, exchangeNode) : exchangeNode;

				// Futures
				if (symbol.SymbolType == SymbolType.Derivative || symbol.SymbolType == SymbolType.Future)
				{
					if (!string.IsNullOrEmpty(symbol.Root))
					{
						// Futures without a Root and without an underlier get no node under the
						// futures type, though the options block below still looks at them.
						TreeNode rootNode = symbolTypeNode.Nodes.FindByTagValue(symbol.Root);

						if (rootNode == null)
						{
							rootNode = new FuturesUnderlierNode(symbol.Root, symbol.Exchange.Id, symbol.ConnectionId, isSearch);
							symbolTypeNode.Nodes.Add(rootNode);
							underlierNodes.Add((UnderlierNode)rootNode);
						}

						((FuturesUnderlierNode)rootNode).AddChildSymbol(symbol);
					}
				}
				else
				{
					// Spot/Stocks
					var node = new SymbolTreeNode(symbol);

					IHaveNodes parent;
					if (symbol.Group != null)
					{
						// Group nodes are tagged with the group id and use the group's SortIndex;
						// a group is created for its first symbol.
						var groupNode = symbolTypeNode.Nodes.FindByTagValue(symbol.Group.Id);
						if (groupNode == null)
						{
							groupNode = new TreeNode(symbol.Group.GroupName)
							{
								Tag = symbol.Group.Id,
								SortIndex = symbol.Group.SortIndex
							};
							symbolTypeNode.Nodes.Add(groupNode);
						}

						parent = groupNode;
					}
					else
					{
						parent = symbolTypeNode;
					}

					parent.Nodes.Add(node);

					// Unknown counts as available here, so a symbol whose futures have not been
					// determined still gets an underlier entry when the Derivative type is
					// selected.
					if ((symbol.AvailableFutures == AvailableDerivatives.Unknown || symbol.AvailableFutures == AvailableDerivatives.Present) && this.symbolTypeSelectorViewController.SelectedSymbolTypes.Contains(SymbolType.Derivative))
					{
						// This Derivative type node is created under exchangeNode even when
						// addSymbolTypeNode is false.
						TreeNode futuresNode = this.GetOrAddSymbolTypeNode(SymbolType.Derivative, exchangeNode);
						TreeNode underlierNode = futuresNode.Nodes.FindByTagValue(symbol.Id);

						if (underlierNode == null)
						{
							underlierNode = new FuturesUnderlierNode(symbol, isSearch);
							futuresNode.Nodes.Add(underlierNode);

							UnderlierNode futureUnderlierNode = (UnderlierNode)underlierNode;
							// Only derivatives on the same connection whose Underlier.Id equals
							// this symbol's Id are attached, and only when the node is first
							// created.
							foreach (var childSymbol in symbols.Where(s => s.ConnectionId == symbol.ConnectionId && s.Underlier != null && s.Underlier.Id == symbol.Id && s.SymbolType == SymbolType.Derivative))
							{
								futureUnderlierNode.AddChildSymbol(childSymbol);
							}

							underlierNodes.Add(futureUnderlierNode);
						}
					}
				}

				// Options
				if (symbol.AvailableOptions == AvailableDerivatives.Unknown || symbol.AvailableOptions == AvailableDerivatives.Present)
				{
					if (this.symbolTypeSelectorViewController.SelectedSymbolTypes.Contains(SymbolType.Option))
					{
						// Option underliers go under each exchange in AvailableOptionsExchanges,
						// looked up directly under parentNode even when exchange nodes are
						// otherwise skipped. If the list is empty, they go under the symbol's own
						// exchange node. For example, two listed exchanges put the underlier under
						// both Option type nodes.
						IHaveNodes[] optionExchangeNodes = !symbol.AvailableOptionsExchanges.Any() ?
							new IHaveNodes[] { exchangeNode } :
							symbol.AvailableOptionsExchanges.Select(x => this.GetOrAddExchangeNode(x, parentNode)).ToArray();

						foreach (IHaveNodes optionExchangeNode in optionExchangeNodes)
						{
							if (optionExchangeNode == null)
								continue;

							TreeNode optionSymbolTypeNode = this.GetOrAddSymbolTypeNode(SymbolType.Option, optionExchangeNode);
							// Futures/Spot
							if (symbol.SymbolType == SymbolType.Derivative || symbol.SymbolType == SymbolType.Future)
							{
								if (symbol.Underlier != null)
								{
									TreeNode optionUnderlierNode = optionSymbolTypeNode.Nodes.FindByTagValue(symbol.Underlier.Id);
									if (optionUnderlierNode == null)
									{
										optionUnderlierNode = new FurutesUnderlierForOptionsNode(symbol.Underlier, isSearch);
										optionSymbolTypeNode.Nodes.Add(optionUnderlierNode);
										underlierNodes.Add((UnderlierNode)optionUnderlierNode);
									}

									((UnderlierNode)optionUnderlierNode).AddChildSymbol(symbol);
								}
								else if (!string.IsNullOrEmpty(symbol.Root))
								{
									TreeNode optionRootNode = optionSymbolTypeNode.Nodes.FindByTagValue(symbol.Root);

									if (optionRootNode == null)
									{
										optionRootNode = new FurutesUnderlierForOptionsNode(symbol.Root, symbol.Exchange.Id, symbol.ConnectionId, isSearch);
										optionSymbolTypeNode.Nodes.Add(optionRootNode);
										underlierNodes.Add((UnderlierNode)optionRootNode);
									}

									((UnderlierNode)optionRootNode).AddChildSymbol(symbol);
								}
							}
							else
							{
								// Option underliers are keyed by the symbol Id. Their initial
								// children are that symbol's derivative group from
								// symbolsWithUnderliers.
								TreeNode optionNode = optionSymbolTypeNode.Nodes.FindByTagValue(symbol.Id);
								if (optionNode == null)
								{
									optionNode = new OptionsUnderlierNode(symbol);
									optionSymbolTypeNode.Nodes.Add(optionNode);
								}

								UnderlierNode optionUnderlierNode = (UnderlierNode)optionNode;
								underlierNodes.Add(optionUnderlierNode);

								var found = symbolsWithUnderliers.FirstOrDefault(g => symbol.Equals(g.Key));
								if (found != null)
								{
									foreach (var childSymbol in found)
									{
										optionUnderlierNode.AddChildSymbol(childSymbol);
									}
								}
							}
						}
					}
				}
			}

			// populate all virtual nodes
			foreach (UnderlierNode n in underlierNodes)
			{
				n.Populate();
			}

			// The sort is recursive here, unlike the non-recursive calls in
			// PopulateConnectionsNodes.
			TreeRecurciveSort(parentNode, true);
		}

		private void SymbolDetailsButton_Click(object sender, EventArgs e)
		{
			this.IsSymbolDetailsVisible = !this.IsSymbolDetailsVisible;
		}

		private void LookUpTree_SelectionChanged(object sender, EventArgs e)
		{
			this.PopulateSymbolDetails();
		}

		#endregion

		#region Filter

		/// <summary>
		/// Only stores the text and writes it into the input. No search is requested; the caller's
		/// PopulateTree uses the stored text.
		/// </summary>
		private void InitSearchRequest(string requestPart)
		{
			this.filterSymbolsText = requestPart;

			this.Window.Browser.UpdateHtml(SEARCH_INPUT_TEXT, HtmlAction.SetValue, requestPart);
		}

		protected virtual void Tree_NodeDoubleClick(object sender, TreeNodeMouseEventArgs ev)
		{
			this.AplySymbolSelection(new List<TreeNode> { ev.Node });
		}

		/// <summary>
		/// The recent entry comes from the tree's current SelectedNode, not from the applied
		/// symbols, and nothing is recorded when that node's Tag is not a Symbol. An existing entry
		/// moves to the front. A new entry in a full list of 10 makes 11, so index 10, the oldest,
		/// is removed.
		/// </summary>
		private void UpdateRecentSymbols()
		{
			if (this.LookUpTree?.SelectedNode?.Tag is not Symbol symbol)
			{
				return;
			}

			if (recentSymbols.Any(s => s.Equals(symbol)))
			{
				recentSymbols.Remove(symbol);
			}

			recentSymbols.Insert(0, symbol);

			if (recentSymbols.Count > MAXIMUM_COUNT_RECENT_SYMBOLS)
			{
				recentSymbols.RemoveAt(MAXIMUM_COUNT_RECENT_SYMBOLS);
			}
		}

		/// <summary>
		/// Shared placeholder child. Its LOADING tag is what the expand handler and the Enter
		/// filter check for.
		/// </summary>
		internal static TreeNode CreateLoadingNode()
		{
			return new TreeNode("Loading...".key()) { Tag = LOADING };
		}

		protected TreeNode GetOrAddExchangeNode(Symbol symbol, IHaveNodes parentNode)
		{
			if (symbol.Exchange == null)
			{
				// Symbols without an exchange are logged and return null; callers skip them.
				Core.Instance.Loggers.Log($"Symbol {symbol.Name} without exchange", LoggingLevel.System);
				return null;
			}
			else
			{
				return this.GetOrAddExchangeNode(symbol.Exchange, parentNode);
			}
		}

		private TreeNode GetOrAddExchangeNode(Exchange exchange, IHaveNodes parentNode)
		{
			// Exchange nodes are keyed by exchange id within the given parent, so the same
			// exchange appears once per parent.
			TreeNode node = parentNode.Nodes.FindByTagValue(exchange.Id);
			if (node == null)
			{
				node = new ExchangeTreeNode(exchange);
				parentNode.Nodes.Add(node);
			}

			return node;
		}

		protected TreeNode GetOrAddSymbolTypeNode(SymbolType symbolType, IHaveNodes parentNode)
		{
			// Type nodes are tagged with the SymbolType value itself and titled with its name.
			// Each new node gets its own icon Font at 17 points and a SolidBrush in the type's
			// colour.
			TreeNode node = parentNode.Nodes.FindByTagValue(symbolType);
			if (node == null)
			{
				node = new TreeNode(symbolType.ToString()) { Tag = symbolType, FontImageGlyph = GetSymbolypeNodeGlyph(symbolType), FontImageFont = new Font(Resources.Fonts.IconsFont10.FontFamily, 17f), FontImageBrush = new SolidBrush(this.GetSymbolTypeNodeColor(symbolType)) };
				parentNode.Nodes.Add(node);
			}

			return node;
		}

		private void LookUpTree_NodeAfterCollapseChanged(object sender, TreeNodeMouseEventArgs ev)
		{
			// Acts only when a node is expanded, and only for node types that load children
			// lazily.
			if (ev.Node.Collapsed)
				return;

			if (ev.Node is not IExpandActionNode expandNode)
			{
				return;
			}

			// The node should be populated only if it has a 'loading node' child
			if (!ev.Node.Nodes.Any(n => n.Tag?.ToString() == LOADING))
			{
				return;
			}

			// OnNodeExpanded clears the children, including the loading child, so the guard above
			// stops a second fetch on later expands.
			expandNode.OnNodeExpanded();
		}

		private void LookUpTree_NodeAfterTextClicked(object sender, TreeNodeMouseEventArgs ev)
		{
			// Only a single right-click on a symbol node opens the menu. The top-level ancestor
			// decides which entries are shown.
			if (ev.Node is SymbolTreeNode node && ev.Clicks == 1 && ev.Button == NativeMouseButtons.Right)
			{
				// find root node
				TreeNode topParent = node;

				while (topParent.ParentNode != null)
					topParent = topParent.ParentNode;

				NativeContextMenu nativeContextMenu = new NativeContextMenu(Array.Empty<NativeMenuItem>());

				// Under Favorites the menu offers removal; anywhere else it offers "Add to
				// favorites". A symbol under Recent therefore gets "Add to favorites", "Remove
				// from recent" and "Remove all from recent".
				if (topParent.Tag?.ToString() == FAVORITES)
					nativeContextMenu.Items.Add(CreateNativeMenuItemToRemove(node, favoriteSymbols, "Remove from favorites", FAVORITES));
				else
					nativeContextMenu.Items.Add(CreateNativeMenuItemToAddToFavorites(node));

				if (topParent.Tag?.ToString() == RECENT)
				{
					nativeContextMenu.Items.Add(CreateNativeMenuItemToRemove(node, recentSymbols, "Remove from recent", RECENT));
					nativeContextMenu.Items.Add(CreateNativeMenuItemToRemoveAll(node, recentSymbols, "Remove all from recent", RECENT));
				}

				this.ShowContextMenu(nativeContextMenu);
			}
		}

		/// <summary>
		/// The menu item's Tag carries the clicked node. Its action removes the symbol from the
		/// shared list passed in, removes that node from the top-level root found by tag, and hides
		/// the root once the list is empty. If no such root is found, only the list changes.
		/// </summary>
		private NativeMenuItem CreateNativeMenuItemToRemove(TreeNode selectedNode, List<Symbol> symbols, string text, string rootNodeTagValue)
		{
			return new NativeMenuItem()
			{
				Text = text.loc(),
				Tag = selectedNode,
				Action = (NativeMenuItem item) =>
				{
					SymbolTreeNode node = item.Tag as SymbolTreeNode;
					Symbol symbol = node?.Tag as Symbol;
					symbols.Remove(symbol);

					TreeNode rootNode = LookUpTree.Nodes.FindByTagValue(rootNodeTagValue);

					if (rootNode == null)
						return;

					this.LookUpTree.SuspendDrawing = true;

					rootNode.Nodes.Remove(node);
					rootNode.Visible = symbols.Any();

					this.LookUpTree.SuspendDrawing = false;
					this.LookUpTree.RedrawBuffer();
				}
			};
		}

		/// <summary>
		/// Empties the shared list, then clears and hides the top-level root found by tag.
		/// </summary>
		private NativeMenuItem CreateNativeMenuItemToRemoveAll(TreeNode selectedNode, List<Symbol> symbols, string text, string rootNodeTagValue)
		{
			return new NativeMenuItem()
			{
				Text = text.loc(),
				Tag = selectedNode,
				Action = (NativeMenuItem item) =>
				{
					symbols.Clear();
					TreeNode rootNode = LookUpTree.Nodes.FindByTagValue(rootNodeTagValue);

					if (rootNode == null)
						return;

					this.LookUpTree.SuspendDrawing = true;

					rootNode.Nodes.Clear();
					rootNode.Visible = false;

					this.LookUpTree.SuspendDrawing = false;
					this.LookUpTree.RedrawBuffer();
				}
			};
		}

		/// <summary>
		/// Does nothing when the symbol is already a favorite. Otherwise it goes first in the list
		/// and first under the Favorites root, which becomes visible. If no root is found, only the
		/// list is updated, and the node appears at the next rebuild.
		/// </summary>
		private NativeMenuItem CreateNativeMenuItemToAddToFavorites(TreeNode node)
		{
			return new NativeMenuItem()
			{
				Text = "Add to favorites".loc(),
				Tag = node,
				Action = (item) =>
				{
					Symbol selectedSymbol = (item.Tag as SymbolTreeNode)?.Tag as Symbol;

					if (favoriteSymbols.Contains(selectedSymbol))
						return;

					favoriteSymbols.Insert(0, selectedSymbol);

					TreeNode rootNode = LookUpTree.Nodes.FindByTagValue(FAVORITES);

					if (rootNode == null)
						return;

					this.LookUpTree.SuspendDrawing = true;

					rootNode.Nodes.Insert(0, new SymbolTreeNode(selectedSymbol) { SymbolDescription = selectedSymbol.Connection?.Name });
					rootNode.Visible = true;

					this.LookUpTree.SuspendDrawing = false;
					this.LookUpTree.RedrawBuffer();
				}
			};
		}

		/// <summary>
		/// A sort exception is logged and swallowed, so one failing comparison does not stop the
		/// tree from being built. Recursion goes only into nodes that have children; with the
		/// default false only parentNode's direct children are reordered.
		/// </summary>
		protected static void TreeRecurciveSort(IHaveNodes parentNode, bool recurcive = false)
		{
			try
			{
				parentNode.Nodes.Sort();
			}
			catch (Exception ex)
			{
				Core.Instance.Loggers.Log(ex);
			}

			if (recurcive)
			{
				foreach (var node in parentNode.Nodes)
				{
					if (node.Nodes.Count > 0)
						TreeRecurciveSort(node, recurcive);
				}
			}
		}

		#endregion

		#region Private methods

		/// <summary>
		/// Glyph from the icon font for a type node. Derivative and Future share one glyph, and
		/// unlisted types get an empty string.
		/// </summary>
		private static string GetSymbolypeNodeGlyph(SymbolType type)
		{
			return type switch
			{
				SymbolType.Forex => "\uE916",
				SymbolType.Equity => "\uE91A",
				SymbolType.CFD => "\uE91B",
				SymbolType.Index => "\uE967",
				SymbolType.Derivative or SymbolType.Future => "\uE919",
				SymbolType.Option => "\uE917",
				SymbolType.Crypto => "\uE969",
				SymbolType.Spread => "\uE940",
				SymbolType.Spot => "\uE96A",
				SymbolType.Synthetic => "\uE95A",
				SymbolType.Bond => "\uE970",
				SymbolType.Commodity => "\uE975",
				SymbolType.Bundle => "\uE979",
				_ => string.Empty
			};
		}

		/// <summary>
		/// Crypto uses a fixed blue, and any type not listed falls back to green.
		/// </summary>
		private Color GetSymbolTypeNodeColor(SymbolType type)
		{
			return type switch
			{
				SymbolType.Forex => this.ForexColor,
				SymbolType.Equity => this.EquityColor,
				SymbolType.CFD => this.CFDColor,
				SymbolType.Index => this.IndexColor,
				SymbolType.Derivative or SymbolType.Future => this.FutureColor,
				SymbolType.Option => this.OptionColor,
				SymbolType.Crypto => Color.Blue,
				SymbolType.Spot => this.SpotColor,
				_ => Color.Green
			};
		}

		private void OnFilterTextChanged(string elementId, object args)
		{
			// A null value counts as empty text, which the builders treat as no filter.
			this.filterSymbolsText = args as string ?? string.Empty;

			this.RequestSearch();
		}

		/// <summary>
		/// Debounces typing. Each call cancels the previous delay, so only the last call within 500
		/// ms rebuilds the tree. For example, keystrokes 100 ms apart for "e", "u", "r" give one
		/// PopulateTree, 500 ms after "r". When ct is cancelled, Wait(ct) throws inside the earlier
		/// task and ends it before PopulateTree.
		/// </summary>
		private void RequestSearch()
		{
			if (this.searchDelayCancelationSource != null)
			{
				this.searchDelayCancelationSource.Cancel();
				this.searchDelayCancelationSource.Dispose();
			}

			this.searchDelayCancelationSource = new CancellationTokenSource();
			CancellationToken ct = this.searchDelayCancelationSource.Token;

			Task.Factory.StartNew(() =>
			{
				Task.Delay(500, ct).Wait(ct);

				if (ct.IsCancellationRequested)
					return;

				// search
				this.PopulateTree();
			}, ct);
		}

		/// <summary>
		/// A node tagged with a Symbol yields that symbol. In any mode other than Single, a
		/// non-symbol node yields every symbol found under it; for example, selecting an exchange
		/// node in Multiple mode collects all its symbol leaves. In Single mode a non-symbol node
		/// yields nothing.
		/// </summary>
		private IEnumerable<Symbol> GetSelectedSymbol(TreeNode node)
		{
			List<Symbol> list = new List<Symbol>();

			if (node.Tag is Symbol selectedSymbol)
			{
				list.Add(selectedSymbol);
			}
			else if (this.SelectionMode != SelectionMode.Single)
			{
				foreach (var sNode in node.Nodes)
				{
					list.AddRange(this.GetSelectedSymbol(sNode));
				}
			}

			return list;
		}

		private void SymbolSearchFilterAplyConnectionFiltration()
		{
			// Exchange and type choices depend on the selected connections, so both selectors are
			// repopulated before the search.
			this.exchangeSelectorViewController.Populate();
			this.symbolTypeSelectorViewController.Populate();

			this.RequestSearch();
		}

		private void SymbolSearchFilterAplyFiltration()
		{
			this.RequestSearch();
		}

		private void OnShowFiltersClick(object sender, EventArgs e)
		{
			this.ShowFilterPanel = !this.ShowFilterPanel;
		}

		private void OnCollapseAllClick(object sender, EventArgs e)
		{
			this.LookUpTree?.CollapseAll();
		}

		private void OnExpandExchangesClick(object sender, EventArgs e)
		{
			this.ExpandForLevel(1);
		}

		private void OnExpandTypes(object sender, EventArgs e)
		{
			this.ExpandForLevel(2);
		}

		/// <summary>
		/// Collapses everything, then expands nodes with children down to the given depth.
		/// </summary>
		private void ExpandForLevel(int level)
		{
			if (LookUpTree == null)
				return;

			this.LookUpTree.SuspendDrawing = true;

			this.LookUpTree.CollapseAll();
			ExpandNodesForLevelRecurcive(LookUpTree, level, 0);

			this.LookUpTree.SuspendDrawing = false;
			this.LookUpTree.RedrawBuffer();
		}

		/// <summary>
		/// currentLevel counts the depth being expanded. For example, with level 2 the first call
		/// expands the top-level nodes, the next expands their children, and the third sees 3 &gt;
		/// 2 and stops.
		/// </summary>
		private void ExpandNodesForLevelRecurcive(IHaveNodes haveNodes, int level, int currentLevel)
		{
			if (haveNodes == null || haveNodes.Nodes.Count == 0)
				return;

			currentLevel += 1;
			if (currentLevel > level)
				return;

			foreach (var node in haveNodes.Nodes)
			{
				if (node.Nodes.Count == 0)
					continue;

				LookUpTree.SetNodeCollapseState(node, false);
				ExpandNodesForLevelRecurcive(node, level, currentLevel);
			}
		}

		public override void OnKeyDown(NativeKeyEventArgs ev)
		{
			if (LookUpTree == null)
				return;

			// Down pressed while the search input has focus moves into the tree: the first node is
			// selected if nothing is, otherwise the key is forwarded. Focus then goes to the tree.
			if (ev.Key == NativeKey.Down && this.Window.Browser.FocusedNative)
			{
				if (LookUpTree.Nodes.Count > 0)
				{
					if (LookUpTree.SelectedNodes == null || LookUpTree.SelectedNodes.Count == 0)
					{
						LookUpTree.SelectedNode = LookUpTree.Nodes[0];
					}
					else
					{
						LookUpTree.ProcessKeyDown(ev);
					}
					LookUpTree.RedrawBuffer();
					PopulateSymbolDetails();
				}
				LookUpTree.Focus();
				ev.Handled = true;
			}
			else if (ev.Key == NativeKey.Enter)
			{
				if (LookUpTree.SelectedNodes == null)
					return;

				if (LookUpTree.SelectedNodes.Count == 0)
				{
					// Candidate leaves exclude placeholders and the Favorites and Recent roots; an
					// empty root has no children and would otherwise count as a leaf.
					var interestedNodes = LookUpTree.AllNodes.Where(n => !n.HasChildNodes && n.Tag?.ToString() != LOADING && n.Tag?.ToString() != NO_SYMBOLS && n.Tag?.ToString() != RECENT && n.Tag?.ToString() != FAVORITES).ToList();
					if (interestedNodes.Count == 1)
					{
						ev.Handled = this.AplySymbolSelection(interestedNodes);
					}
					else if (!string.IsNullOrEmpty(filterSymbolsText))
					{
						// Every candidate whose text contains the filter is applied. For example,
						// "eur" with leaves "EURUSD" and "EURGBP" sends both symbols to the
						// callback, even in Single mode, because each leaf is tagged with its
						// symbol.
						var singleNode = interestedNodes.Where(node => node?.Text?.Contains(filterSymbolsText, StringComparison.InvariantCultureIgnoreCase) == true);
						if (singleNode != null && singleNode.Count() >= 1)
							ev.Handled = this.AplySymbolSelection(singleNode);
					}
				}
				else
				{
					ev.Handled = this.AplySymbolSelection(LookUpTree.SelectedNodes);
				}
			}
			else if (ev.Key == NativeKey.Escape)
			{
				this.Window.Close();
				ev.Handled = true;
			}
			else
			{
				// Any other key is passed to the tree, and the details panel then follows the new
				// selection.
				LookUpTree.ProcessKeyDown(ev);
				this.PopulateSymbolDetails();
			}

			base.OnKeyDown(ev);
		}

		private void UpdateFilterPanelState()
		{
			// The filter panel's "none" class and the toolbar's "double" class are toggled
			// together, so the toolbar grows to two rows whenever the panel is visible.
			if (this.showFilterPanel)
			{
				this.Window.Browser.UpdateHtml(FILTER_BUTTONS_PANEL, HtmlAction.RemoveClass, "none");
				this.Window.Browser.UpdateHtml(TOOLBAR_ID, HtmlAction.AddClass, CSS_CLASS_DOUBLE);
			}
			else
			{
				this.Window.Browser.UpdateHtml(FILTER_BUTTONS_PANEL, HtmlAction.AddClass, "none");
				this.Window.Browser.UpdateHtml(TOOLBAR_ID, HtmlAction.RemoveClass, CSS_CLASS_DOUBLE);
			}
		}

		/// <summary>
		/// The recent list is updated only when exactly one symbol is applied, counted before
		/// duplicates are removed. The window closes whether or not a callback was supplied.
		/// </summary>
		protected void AplySymbolSelection(IEnumerable<Symbol> symbols)
		{
			if (symbols.Count() == 1)
			{
				UpdateRecentSymbols();
			}

			this.callbackSelectedSymbol?.Invoke(symbols.Distinct().ToList());

			this.Window.Close();
		}

		private void LookUpTree_ApplyButtonClick()
		{
			AplySymbolSelection(this.GetSelectedSymbols());
		}

		private IEnumerable<Symbol> GetSelectedSymbols()
		{
			List<Symbol> symbols = new List<Symbol>();

			foreach (var node in LookUpTree.SelectedNodes)
			{
				symbols.AddRange(this.GetSelectedSymbol(node));
			}

			return symbols;
		}

		private void UpdateFilterButtonVisibility()
		{
			// The filter panel is shown when at least one selector is visible.
			this.ShowFilterPanel = this.connectionSelectorViewController.Visible || this.symbolTypeSelectorViewController.Visible || this.exchangeSelectorViewController.Visible;
		}

		#endregion

		public override ConnectionDependency GetConnectionStateDependency()
		{
			return ConnectionDependency.TotalDependency;
		}

		public override void OnConnectionStateChanged(Connection connection, ConnectionStateChangedEventArgs e)
		{
			try
			{
				// Connecting transitions are ignored, and hidden windows are not rebuilt;
				// otherwise the same refresh sequence as Populate runs. Errors are logged so a
				// connection event never throws out of the handler.
				if (e.NewState == ConnectionState.Connecting)
				{
					return;
				}

				if (!this.Window.IsVisibleNative)
				{
					return;
				}

				this.connectionSelectorViewController.Populate();
				this.exchangeSelectorViewController.Populate();
				this.symbolTypeSelectorViewController.Populate();
				this.UpdateFilterButtonVisibility();

				this.PopulateTree();
			}
			catch (Exception ex)
			{
				Core.Instance.Loggers.Log(ex);
			}
		}

		#region Symbol Details Placement

		private string RestoreAccountDetailsId { get; set; }

		protected override void OnPluginStateChanged()
		{
			base.OnPluginStateChanged();

			// The embedded details panel is requested once the plugin reaches the Loaded state.
			if (this.PluginState == PluginState.Loaded)
			{
				this.CreateSymbolDetails();
			}
		}

		private void CreateSymbolDetails()
		{
			// The panel is opened only when this id is empty. Its initial bounds at y = -3000 keep
			// it off the visible screen until EmbedLookup reparents it.
			if (string.IsNullOrEmpty(this.RestoreAccountDetailsId))
			{
				CreatePluginInitialInfo info = new CreatePluginInitialInfo
				{
					Bounds = new Rectangle(100, -3000, 165, 50),
				};

				Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
				{
					Name = "SymbolDetailsEmbeddedPanel",
					Parameters = new PluginParameters("OWNER_PLUGIN", this),
					CreatePluginInitialInfo = info,
					CommandCallback = this.EmbedLookup
				});
			}
		}

		/// <summary>
		/// Runs as the open command's callback. A null plugin is logged as an error. Otherwise, on
		/// the window thread, the panel is reparented into this window, stretched vertically,
		/// stripped of header and border, and given the persisted visibility through
		/// IsSymbolDetailsVisible, which also resizes the window.
		/// </summary>
		private void EmbedLookup(IPlugin plugin)
		{
			if (plugin == null)
			{
				Core.Instance.Loggers.Log($"Fail to assign OE to {this.Title}", LoggingLevel.Error);
				return;
			}

			try
			{
				this.SymbolDetailsPlugin = plugin;

				this.Window.Invoke(() =>
				{
					Application.Instance.SendCommand(new ApplicationCommandSetParent() { Plugin = this.SymbolDetailsPlugin, Parent = this });
					this.SymbolDetailsPlugin.Window.Layout.VerticalAlignment = NativeVerticalAlignment.Stretch;

					Plugin embeddedPlugin = plugin as Plugin;
					if (embeddedPlugin != null)
					{
						embeddedPlugin.HeaderVisible = false;
						embeddedPlugin.BorderVisible = false;
					}

					UpdatePanelWidth();

					this.IsSymbolDetailsVisible = isSymbolDetailsVisibleStatic;

					this.OnLayoutUpdated();
				});
			}
			catch (Exception ex)
			{
				Core.Instance.Loggers.Log(ex);
			}
		}

		private void UpdatePanelWidth()
		{
			// Reads the button's Checked state rather than the field, so callers update the button
			// first, as the IsSymbolDetailsVisible setter does.
			this.Window.Browser.UpdateHtml("panel", symbolDetailsButton.Checked ? HtmlAction.AddClass : HtmlAction.RemoveClass, "withSidebar");
		}

		private void PopulateSymbolDetails()
		{
			if (this.SymbolDetailsPlugin is ICurrentSymbol csPlug)
			{
				// When the selected node carries no Symbol, the panel's current symbol is set to
				// null.
				csPlug.CurrentSymbol = this.LookUpTree?.SelectedNode?.Tag as Symbol;
			}
		}

		#endregion
	}
}
