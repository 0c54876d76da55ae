/*
 * Shows a modal account picker: a tree of connections and their accounts, with "Favorite accounts"
 * and "Recent accounts" group nodes on top, a search box, a connection filter and an embedded
 * account details panel to the right. The favorites list, the recent list and the details
 * visibility flag are static, so every instance shares them, and they are saved and restored
 * through GeneralSettings. Initialize wires the tree, browser elements and buttons. Populate then
 * reads the caller's parameters, clears the search text and rebuilds the tree through
 * PopulateTree. Choosing an account by double click or Tab records it as recent, passes it to the
 * caller's callback and closes the window. The details panel is requested while the plugin is
 * Initializing and is attached later, when EmbedLookup receives it.
 */
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Native;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.GDI.Tree;
using TradingPlatform.PresentationLayer.Renderers;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using System;
using AccountsLookupPlugin.ViewControllers;

namespace AccountsLookupPlugin
{
    /// <summary>
    /// Every tree rebuild goes through PopulateTree, which draws its data from the connection
    /// selector or a fixed connection id, plus the static favorite and recent lists.
    /// </summary>
    public class AccountsLookupPlugin : Plugin
    {
        /// <summary>
        /// Glyph drawn with the icons font beside nodes whose account reports IsLocked; other
        /// account nodes get a null glyph.
        /// </summary>
        private const string LOCK_GLYPH = "\uE902";
        /// <summary>
        /// Extra top margin given to the tree while the filter buttons panel is shown, so the tree
        /// starts below it.
        /// </summary>
        private const int FILETER_BUTTONS_PANEL_HEIGHT = 30;
        /// <summary>
        /// Bottom margin kept free under both the tree and the details panel.
        /// </summary>
        private const int FOOTER_HEIGHT = 30;
        /// <summary>
        /// Window width with only the tree; DefaultSize and the IsAccountDetailsVisible setter
        /// choose between this and FULL_PANEL_WIDTH.
        /// </summary>
        private const int DEFAULT_PANEL_WIDTH = 331;
        /// <summary>
        /// Window width when the details panel is shown beside the tree.
        /// </summary>
        private const int FULL_PANEL_WIDTH = 659;

        /// <summary>
        /// Id of the search input in the browser page; it is the source of the oninput event and
        /// the target of focus and placeholder updates.
        /// </summary>
        private const string SEARCH_INPUT_TEXT = "search_input_text";
        /// <summary>
        /// Id of the filter buttons panel, hidden by the "none" class.
        /// </summary>
        private const string FILTER_BUTTONS_PANEL = "filter_buttons_panel";
        private const string TOOLBAR_ID = "toolbar";
        /// <summary>
        /// Class added to the toolbar while the filter panel is shown.
        /// </summary>
        private const string CSS_CLASS_DOUBLE = "double";

        /// <summary>
        /// Tag of the favorites group node, used to find it with FindByTagValue, to pick the
        /// context menu items and to skip the node on Tab.
        /// </summary>
        private const string FAVORITES = "Favorites";
        /// <summary>
        /// Tag of the recent group node, used in the same three ways as FAVORITES.
        /// </summary>
        private const string RECENT = "Recent";
        /// <summary>
        /// Cap on recentAccounts: inserting an 11th account removes the last, oldest entry, so at
        /// most 10 remain.
        /// </summary>
        private const int MAXIMUM_COUNT_RECENT_ACCOUNTS = 10;

        /// <summary>
        /// Static, so it is shared by all instances and outlives the window; the most recently
        /// chosen account sits at index 0.
        /// </summary>
        private static List<Account> recentAccounts = new List<Account>();
        /// <summary>
        /// Static favorites list; "Add to favorites" inserts at index 0, so the newest favorite
        /// comes first.
        /// </summary>
        private static List<Account> favoriteAccounts = new List<Account>();

        /// <summary>
        /// Persisted details visibility; a new instance copies it into IsAccountDetailsVisible when
        /// the details panel is embedded.
        /// </summary>
        private static bool isAccountDetailsVisibleStatic;

        /// <summary>
        /// Describes the window: modal, centred on screen, without header or taskbar entry, and
        /// with its state saved in the cache.
        /// </summary>
        public static PluginInfo GetInfo()
        {
            return new PluginInfo
            {
                Name = "AccountsLookupPlugin",
                Title = loc.key("Account lookup"),
                HelpURL = "https://help.tradingterminal.example/getting-started/instruments-lookup",
                WindowParameters = new NativeWindowParameters(NativeWindowParameters.Screen)
                {
                    AllowsTransparency = true,
                    WindowBehavior = NativeWindowBehavior.OpenModal,
                    CachingBehavior = CachingBehavior.SaveState,
                    WindowDefaultPositionType = NativeWindowDefaultPositionType.CenterScreen,
                    ShowInTaskbar = false,
                    HeaderVisible = false,
                },
            };
        }

        /// <summary>
        /// Saves and restores the static state as three items, all hidden on the client.
        /// </summary>
        public static IList<SettingItem> GeneralSettings
        {
            get
            {
                // Each account is wrapped in a SettingItemAccount keyed by its Id.
                List<SettingItem> favoriteItems = favoriteAccounts.Select(s => new SettingItemAccount(s.Id, s)).ToList<SettingItem>();
                List<SettingItem> recentItems = recentAccounts.Select(s => new SettingItemAccount(s.Id, s)).ToList<SettingItem>();

                return new List<SettingItem>
                {
                    new SettingItemBoolean("IsAccountDetailsVisible", isAccountDetailsVisibleStatic){ VisibilityMode = VisibilityMode.HiddenOnClient},
                    new SettingItemGroup("FavoriteAccounts", favoriteItems){ VisibilityMode = VisibilityMode.HiddenOnClient},
                    new SettingItemGroup("RecentAccounts", recentItems){ VisibilityMode = VisibilityMode.HiddenOnClient},
                };
            }

            // Keys that are missing leave the current value as it is; a present group replaces the
            // whole static list with a new one.
            set
            {
                // Turns the incoming items into a lookup by setting name.
                Dictionary<string, SettingItem> settings = (Dictionary<string, SettingItem>)new SettingsHolder(value);

                if (settings.TryGetValue("IsAccountDetailsVisible", out SettingItem isAccountDetails))
                {
                    // The stored value is unboxed directly, so it must be a bool.
                    isAccountDetailsVisibleStatic = (bool)isAccountDetails.Value;
                }

                if (settings.TryGetValue("FavoriteAccounts", out SettingItem favoriteSetting))
                {
                    // A value that is not a list of items leaves favoriteAccounts unchanged.
                    if (favoriteSetting.Value is IList<SettingItem> favorites)
                    {
                        // An entry whose value is not an Account is left out.
                        favoriteAccounts = favorites.Select(si => si.Value as Account).Where(a => a != null).ToList();
                    }
                }

                if (settings.TryGetValue("RecentAccounts", out SettingItem recentSetting))
                {
                    if (recentSetting.Value is IList<SettingItem> recent)
                    {
                        // Same rule as favorites: entries whose value is not an Account are
                        // dropped.
                        recentAccounts = recent.Select(si => si.Value as Account).Where(a => a != null).ToList();
                    }
                }
            }
        }

        public override Size DefaultSize
        {
            // Height is fixed at 475; the width follows the persisted details flag.
            get => new Size(isAccountDetailsVisibleStatic ? AccountsLookupPlugin.FULL_PANEL_WIDTH : AccountsLookupPlugin.DEFAULT_PANEL_WIDTH, 475);
        }

        /// <summary>
        /// Tree of group, connection and account nodes; Dispose sets it to null, and several
        /// handlers check for that.
        /// </summary>
        protected Tree LookUpTree;

        private ButtonViewController treeCollapseAllButton;
        private ButtonViewController treeExpandHeadNodeButton;
        private ButtonViewController treeExpandFirstChildNodeButton;
        private ButtonViewController accountDetailsButton;
        /// <summary>
        /// Current search text; compared as a lower-cased substring of each account's current name
        /// in connection, favorite and recent nodes.
        /// </summary>
        private string filterAccountText;

        /// <summary>
        /// Supplies SelectedConnections when no connectionId is given, and raises AplyFiltration
        /// when its selection changes.
        /// </summary>
        private FilterConnectionsButtonViewController connectionSelectorViewController;

        private bool showFilterPanel;

        /// <summary>
        /// Embedded details plugin; it stays null until EmbedLookup receives it, so each use checks
        /// for null or its type first.
        /// </summary>
        protected IPlugin AccountDetailsPlugin;

        private bool isAccountDetailsVisible;

        /// <summary>
        /// When set, the tree shows only this connection and the selector's choice is not used.
        /// </summary>
        private string connectionId;
        /// <summary>
        /// Account passed in by the caller; the matching node is selected while the tree is built.
        /// </summary>
        private Account selectedAccount;

        /// <summary>
        /// Receives the chosen account before the window closes.
        /// </summary>
        private Action<Account> callBackAction;

        /// <summary>
        /// Write-only pass-through to the connection selector; it does nothing before Initialize
        /// creates the selector.
        /// </summary>
        private AccountLookupViewControllerFiltration Filtration
        {
            set
            {
                if (this.connectionSelectorViewController != null)
                    this.connectionSelectorViewController.Filtration = value;
            }
        }

        public bool ShowFilterPanel
        {
            get { return this.showFilterPanel; }

            // The tree's top margin depends on this flag, so the layout is recomputed on the
            // window thread after the HTML classes change.
            set
            {
                this.showFilterPanel = value;
                this.UpdateFilterPanelState();
                this.Window.Invoke(() => this.OnLayoutUpdated());
            }
        }

        /// <summary>
        /// The details panel is requested once, when the plugin enters the Initializing state.
        /// </summary>
        protected override void OnPluginStateChanged()
        {
            base.OnPluginStateChanged();

            if (this.PluginState == PluginState.Initializing)
                this.CreateAccountDetails();
        }


        /// <summary>
        /// Opens the details panel with this plugin as OWNER_PLUGIN; the result arrives later in
        /// EmbedLookup, so AccountDetailsPlugin may still be null during Populate.
        /// </summary>
        private void CreateAccountDetails()
        {
            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
            {
                Name = "AccountDetailsEmbeddedPanel",
                Parameters = new PluginParameters("OWNER_PLUGIN", this),
                CommandCallback = EmbedLookup,
            });
        }

        /// <summary>
        /// A null plugin means the panel could not be opened; the error is logged and the lookup
        /// carries on without details.
        /// </summary>
        private void EmbedLookup(IPlugin plugin)
        {
            if (plugin == null)
            {
                Core.Instance.Loggers.Log("Fail to assign OE to " + this.Title, LoggingLevel.Error);
                return;
            }
            try
            {
                this.AccountDetailsPlugin = plugin;
                // Re-parenting and layout changes run on the window thread.
                this.Window.Invoke(() =>
                {
                    Application.Instance.SendCommand(new ApplicationCommandSetParent()
                    {
                        Plugin = this.AccountDetailsPlugin,
                        Parent = this,
                    });

                    // The panel fills the height; its width and horizontal position come from
                    // OnLayoutUpdated.
                    this.AccountDetailsPlugin.Window.Layout.VerticalAlignment = NativeVerticalAlignment.Fill;
                    if (plugin is Plugin accountDetailsPlugin)
                    {
                        accountDetailsPlugin.HeaderVisible = false;
                        accountDetailsPlugin.BorderVisible = false;
                    }

                    this.UpdatePanelWidth();

                    // Restores the persisted flag through the property, which also checks the
                    // button, hides or shows the panel and resizes the window.
                    this.IsAccountDetailsVisible = isAccountDetailsVisibleStatic;

                    this.OnLayoutUpdated();
                });
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex, level: LoggingLevel.Error);
            }
        }

        /// <summary>
        /// The setter needs accountDetailsButton, so it may only run after Initialize.
        /// </summary>
        private bool IsAccountDetailsVisible
        {
            get
            {
                return this.isAccountDetailsVisible;
            }
            set
            {
                this.isAccountDetailsVisible = value;
                // Set before the Invoke because UpdatePanelWidth reads the button's Checked state,
                // not this field.
                this.accountDetailsButton.Checked = value;

                // Also stored statically, so the next window and GeneralSettings get the new
                // choice.
                isAccountDetailsVisibleStatic = value;

                this.Window.Invoke(() =>
                {
                    if (this.AccountDetailsPlugin != null)
                        this.AccountDetailsPlugin.Window.Layout.Visible = value && this.LookUpTree?.SelectedNode?.Tag is Account;

                    this.UpdatePanelWidth();

                    Rectangle rect = this.Window.Bounds;
                    // Keeps position and height and switches only the width, e.g. 331 becomes 659
                    // when details turn on.
                    this.Window.Bounds = new Rectangle(rect.X, rect.Y, this.isAccountDetailsVisible ? FULL_PANEL_WIDTH : DEFAULT_PANEL_WIDTH, rect.Height);
                    this.OnLayoutUpdated();
                });
            }
        }

        /// <summary>
        /// Creates the tree and the browser controls and subscribes every handler that Dispose
        /// later removes.
        /// </summary>
        public override void Initialize()
        {
            base.Initialize();

            this.LookUpTree = new Tree(this.Window);
            this.LookUpTree.SelectionType = TreeSelectionMode.Single;
            LookUpTree.NodeDoubleClick += LookUpTree_NodeDoubleClick;
            LookUpTree.SelectionChanged += LookUpTree_SelectionChanged;
            LookUpTree.NodeAfterTextClicked += this.LookUpTree_NodeAfterTextClicked;

            // Fires on each edit of the search box and passes the input's "value" property to
            // OnFilterTextChanged.
            this.Window.Browser.AddEventHandler(SEARCH_INPUT_TEXT, "oninput", this.OnFilterTextChanged, true, "value");
            this.connectionSelectorViewController = new FilterConnectionsButtonViewController(this.Window.Browser, "connections_selector") { OwnerPlugin = this };
            this.connectionSelectorViewController.Initialize();
            // A change in the connection filter rebuilds the tree.
            this.connectionSelectorViewController.AplyFiltration += this.AccountSearchFilterAplyConnectionFiltration;

            this.treeCollapseAllButton = new ButtonViewController(this.Window.Browser, "collapse_all");
            this.treeCollapseAllButton.Initialize();
            this.treeCollapseAllButton.Click += this.OnCollapseAllClick;

            this.treeExpandHeadNodeButton = new ButtonViewController(this.Window.Browser, "expand_exchanges");
            this.treeExpandHeadNodeButton.Initialize();
            this.treeExpandHeadNodeButton.Click += this.OnExpandHeadNodeClick;

            this.treeExpandFirstChildNodeButton = new ButtonViewController(this.Window.Browser, "expand_types");
            this.treeExpandFirstChildNodeButton.Initialize();
            this.treeExpandFirstChildNodeButton.Click += this.OnExpandFirstChildNode;

            this.accountDetailsButton = new ButtonViewController(this.Window.Browser, "accountDetails");
            this.accountDetailsButton.Initialize();
            this.accountDetailsButton.Click += this.AccountDetailsButton_Click;

            // Rebuilds the tree when custom account properties change.
            Core.Instance.CustomAccountPropertiesProvider.ParametersChanged += this.PopulateTree;

            // Runs last because it sets tooltips on the buttons created above.
            this.Localize();
        }

        private void AccountSearchFilterAplyConnectionFiltration()
        {
            this.PopulateTree();
        }

        /// <summary>
        /// With null parameters only the base runs. Otherwise the filtration goes to the selector
        /// before the selector is populated, the search text is cleared before the tree is rebuilt
        /// so an old filter does not hide accounts, and the tree is built before the details are
        /// filled so a selection exists.
        /// </summary>
        public override void Populate(PluginParameters args = null)
        {
            base.Populate(args);

            if (args is not { } arguments)
                return;

            this.connectionId = arguments.GetParam("ConnectionId") as string;
            this.selectedAccount = arguments.GetParam("ACCOUNT") as Account;
            // Predicate applied to each account of a connection; it does not affect the favorite
            // and recent groups.
            this.DataObjectFilter = arguments.GetParam("DataObjectFilter") as PluginDataObjectFilterHandler;
            this.callBackAction = arguments.GetParam("UPDATE_ACTION") as Action<Account>;
            this.Filtration = arguments.GetParam("Filtration") as AccountLookupViewControllerFiltration;

            // A preselected account is also reported to the application as the last selected
            // account.
            if (this.selectedAccount != null)
                Application.Instance.SendCommand(new ApplicationCommandSetLastSelectedAccount
                {
                    Account = this.selectedAccount,
                });

            this.UpdateFilterPanelState();
            this.connectionSelectorViewController.Populate();
            this.UpdateFilterButtonVisibility();

            this.ClearFilterAccountText();

            this.PopulateTree();

            this.accountDetailsButton.Populate();
            // Runs only if embedding has already finished and the panel implements
            // ICurrentAccount.
            if (this.AccountDetailsPlugin is ICurrentAccount account)
            {
                this.accountDetailsButton.Checked = isAccountDetailsVisibleStatic;
                this.PopulateAccountDetails();
            }

            this.UpdatePanelWidth();

            // Puts the cursor in the search box so typing starts filtering at once.
            this.Window.Browser.UpdateHtml(SEARCH_INPUT_TEXT, HtmlAction.SetFocus);
        }

        private void ClearFilterAccountText()
        {
            // The text is reset both in the field and in the page, so the shown box matches the
            // filter.
            this.filterAccountText = string.Empty;
            this.Window.Browser.UpdateHtml(SEARCH_INPUT_TEXT, HtmlAction.ChangeProperty, this.filterAccountText);
        }

        /// <summary>
        /// Enter in the search box moves into the tree: it selects the first root node if nothing
        /// is selected, or else passes the key to the tree. Tab applies an account, Escape closes
        /// the window, and any other key goes to the tree and refreshes the details. The base
        /// handler runs in every case except when the tree is null.
        /// </summary>
        public override void OnKeyDown(NativeKeyEventArgs ev)
        {
            if (this.LookUpTree == null)
                return;
            if (ev.Key == NativeKey.Return && this.Window.Browser.FocusedNative)
            {
                if (this.LookUpTree.Nodes.Count > 0)
                {
                    if (this.LookUpTree.SelectedNodes == null || this.LookUpTree.SelectedNodes.Count == 0)
                        this.LookUpTree.SelectedNode = this.LookUpTree.Nodes[0];
                    else
                        this.LookUpTree.ProcessKeyDown(ev);

                    // Redraw and details refresh follow the selection change, because setting
                    // SelectedNode here does not go through the mouse path.
                    this.LookUpTree.RedrawBuffer();
                    this.PopulateAccountDetails();
                }
                this.LookUpTree.Focus();
                ev.Handled = true;
            }
            else if (ev.Key == NativeKey.Tab)
            {
                // With an account selected, Tab applies it; ev.Handled stays false when nothing
                // was applied.
                if (this.LookUpTree?.SelectedNode?.Tag is Account selectedAccount)
                    ev.Handled = this.AplyAccountSelection();
                else
                {
                    // select first favorite
                    IEnumerable<TreeNode> nodes = this.LookUpTree.AllNodes.Where(n => !n.HasChildNodes && n.Tag?.ToString() != RECENT && n.Tag?.ToString() != FAVORITES);
                    if (nodes.Count() >= 1)
                        ev.Handled = this.AplyAccountSelection(nodes.FirstOrDefault()?.Tag as Account);
                }
            }
            else if (ev.Key == NativeKey.Escape)
            {
                this.Window.Close();
                ev.Handled = true;
            }
            else
            {
                this.LookUpTree.ProcessKeyDown(ev);
                this.PopulateAccountDetails();
            }

            base.OnKeyDown(ev);
        }

        private void UpdateFilterPanelState()
        {
            // The filter panel is shown by removing "none", and the toolbar gets the double class,
            // which keeps it in step with the extra tree margin.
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
        /// Places the 322-wide tree on the left and the 328-wide details panel 328 pixels in from
        /// the left edge, both above the footer. The tree's top margin is 10, or 10 + 30 = 40 with
        /// the filter panel shown.
        /// </summary>
        protected override void OnLayoutUpdated()
        {
            base.OnLayoutUpdated();

            if (this.LookUpTree != null)
            {
                this.LookUpTree.Layout.Width = 322;
                this.LookUpTree.Layout.HorizontalAlignment = NativeHorizontalAlignment.Left;
                this.LookUpTree.Layout.Margin = this.NonClientMargin
                    .Add(0, 10 + (this.ShowFilterPanel ? AccountsLookupPlugin.FILETER_BUTTONS_PANEL_HEIGHT : 0), 0, AccountsLookupPlugin.FOOTER_HEIGHT);
            }

            if (this.AccountDetailsPlugin != null)
            {
                this.AccountDetailsPlugin.Window.Layout.Margin = this.NonClientMargin.Add(328, 10, 1, AccountsLookupPlugin.FOOTER_HEIGHT);
                this.AccountDetailsPlugin.Window.Layout.HorizontalAlignment = NativeHorizontalAlignment.Left;
                this.AccountDetailsPlugin.Window.Layout.Width = 328;
            }
        }

        /// <summary>
        /// Called when UI language has been changed
        /// </summary>
        public override void Localize()
        {
            base.Localize();

            this.Window.Browser.UpdateHtml("window_title", HtmlAction.SetTextContent, loc._("Close", comment: "PresentationLayer\\Plug-ins\\Screens\\AccountsLookupPlugin\\AccountsLookupPlugin.cs"));
            this.Window.Browser.UpdateHtml(SEARCH_INPUT_TEXT, HtmlAction.SetPlaceHolder, loc._("Search", comment: "PresentationLayer\\Plug-ins\\Screens\\AccountsLookupPlugin\\AccountsLookupPlugin.cs"));

            this.treeCollapseAllButton.Tooltip = loc._("Collapse all", comment: "PresentationLayer\\Plug-ins\\Screens\\AccountsLookupPlugin\\AccountsLookupPlugin.cs");
            this.treeExpandHeadNodeButton.Tooltip = loc._("Expand head node", comment: "PresentationLayer\\Plug-ins\\Screens\\AccountsLookupPlugin\\AccountsLookupPlugin.cs");
            this.treeExpandFirstChildNodeButton.Tooltip = loc._("Expand first child node", comment: "PresentationLayer\\Plug-ins\\Screens\\AccountsLookupPlugin\\AccountsLookupPlugin.cs");
        }

        /// <summary>
        /// Unsubscribes each handler before disposing its source; the tree is set to null so later
        /// handlers that check it return early.
        /// </summary>
        public override void Dispose()
        {
            if (this.LookUpTree != null)
            {
                this.LookUpTree.NodeDoubleClick -= LookUpTree_NodeDoubleClick;
                this.LookUpTree.SelectionChanged -= LookUpTree_SelectionChanged;
                this.LookUpTree.NodeAfterTextClicked -= this.LookUpTree_NodeAfterTextClicked;

                this.LookUpTree.Dispose();
                this.LookUpTree = null;
            }

            if (this.accountDetailsButton != null)
            {
                this.accountDetailsButton.Click -= this.AccountDetailsButton_Click;
                this.accountDetailsButton.Dispose();
            }

            if (this.treeCollapseAllButton != null)
            {
                this.treeCollapseAllButton.Click -= this.OnCollapseAllClick;
                this.treeCollapseAllButton.Dispose();
            }

            if (this.treeExpandHeadNodeButton != null)
            {
                this.treeExpandHeadNodeButton.Click -= this.OnExpandHeadNodeClick;
                this.treeExpandHeadNodeButton.Dispose();
            }

            if (this.treeExpandFirstChildNodeButton != null)
            {
                this.treeExpandFirstChildNodeButton.Click -= this.OnExpandFirstChildNode;
                this.treeExpandFirstChildNodeButton.Dispose();
            }

            if (this.connectionSelectorViewController != null)
            {
                this.connectionSelectorViewController.AplyFiltration -= this.AccountSearchFilterAplyConnectionFiltration;
                this.connectionSelectorViewController.Dispose();
            }

            Core.Instance.CustomAccountPropertiesProvider.ParametersChanged -= this.PopulateTree;

            base.Dispose();
        }

        /// <summary>
        /// Rebuilds the whole tree with drawing suspended and redraws once. Connection nodes are
        /// sorted recursively, and only then are the group nodes inserted at indexes 0 and 1, so
        /// the sort does not move them.
        /// </summary>
        private void PopulateTree()
        {
            this.LookUpTree.SuspendDrawing = true;
            this.LookUpTree.Nodes.Clear();

            if (string.IsNullOrEmpty(connectionId))
            {
                // Null entries in the selector's list are skipped.
                foreach (var conecction in connectionSelectorViewController.SelectedConnections)
                {
                    if (conecction == null)
                        continue;
                    var accounts = conecction.BusinessObjects.Accounts.ToList();
                    if (this.DataObjectFilter != null)
                        accounts = accounts.Where(a => this.DataObjectFilter(a)).ToList();
                    this.PopulateConnectionNode(this.LookUpTree, conecction, accounts);
                }
            }
            else
            {
                // An unknown connectionId yields no connection node, which leads to the
                // placeholder below.
                Connection connection = Core.Instance.Connections[connectionId];
                if (connection != null)
                {
                    var accounts = connection.BusinessObjects.Accounts.ToList();
                    if (this.DataObjectFilter != null)
                        accounts = accounts.Where(a => this.DataObjectFilter(a)).ToList();
                    this.PopulateConnectionNode(this.LookUpTree, connection, accounts);
                }
            }

            // The placeholder appears only when no connection added a node; the group nodes are
            // left out in that case.
            if (!this.LookUpTree.Nodes.Any())
                this.LookUpTree.Nodes.Add(new TreeNode(loc.key("No accounts to display")));
            else
            {
                TreeRecurciveSort(this.LookUpTree);

                this.LookUpTree.Nodes.Insert(0, this.CreateFavoriteNode());
                this.LookUpTree.Nodes.Insert(1, this.CreateRecentNode());
            }
            this.LookUpTree.SuspendDrawing = false;

            this.LookUpTree.RedrawBuffer();
        }

        /// <summary>
        /// Favorites are filtered by the search text, then kept only if their connection is
        /// connected, or only if they belong to connectionId when one is set. The group is hidden
        /// when nothing remains.
        /// </summary>
        private TreeNode CreateFavoriteNode()
        {
            List<Account> accounts = favoriteAccounts;
            if (!string.IsNullOrEmpty(this.filterAccountText))
            {
                accounts = accounts.Where(a => a.GetCurrentName().ToLower().Contains(this.filterAccountText.ToLower())).ToList();
            }

            if (string.IsNullOrEmpty(connectionId))
            {
                accounts = accounts.Where(a => Core.Instance.Connections.Connected.Any(c => c.Id == a.ConnectionId)).ToList();
            }
            else
            {
                accounts = accounts.Where(a => a.ConnectionId == connectionId).ToList();
            }

            var node = new TreeNode("Favorite accounts")
            {
                Tag = AccountsLookupPlugin.FAVORITES,
                Visible = accounts.Any(),
                SortIndex = -50
            };
            foreach (Account account in accounts)
            {
                // The node holds the account that Core.Instance.GetAccount returns for the stored
                // account's info, not the stored instance.
                Account accountCloned = Core.Instance.GetAccount(account.CreateInfo());
                node.Nodes.Add(this.GetAccountNode(accountCloned));
            }

            return node;
        }

        /// <summary>
        /// Built like the favorites group, from recentAccounts and with SortIndex -30.
        /// </summary>
        private TreeNode CreateRecentNode()
        {
            List<Account> accounts = recentAccounts;
            if (!string.IsNullOrEmpty(this.filterAccountText))
            {
                accounts = accounts.Where(a => a.GetCurrentName().ToLower().Contains(this.filterAccountText.ToLower())).ToList();
            }

            if (string.IsNullOrEmpty(connectionId))
            {
                accounts = accounts.Where(a => Core.Instance.Connections.Connected.Any(c => c.Id == a.ConnectionId)).ToList();
            }
            else
            {
                accounts = accounts.Where(a => a.ConnectionId == connectionId).ToList();
            }

            var node = new TreeNode("Recent accounts") { Tag = AccountsLookupPlugin.RECENT, Visible = accounts.Any(), SortIndex = -30 };
            foreach (Account account in accounts)
            {
                Account accountCloned = Core.Instance.GetAccount(account.CreateInfo());
                node.Nodes.Add(this.GetAccountNode(accountCloned));
            }

            return node;
        }

        /// <summary>
        /// A connection with no accounts at all adds no node. If accounts exist but the search text
        /// filters them all out, it gets a "No accounts found at" child instead.
        /// </summary>
        private void PopulateConnectionNode(IHaveNodes parentNode, Connection connection, List<Account> accounts)
        {
            if (accounts.Count == 0)
                return;

            if (!string.IsNullOrEmpty(this.filterAccountText))
            {
                accounts = accounts.Where(a => a.GetCurrentName().ToLower().Contains(this.filterAccountText.ToLower())).ToList();
            }

            TreeNode connectionNode = new TreeNode(connection.Name)
            {
                Tag = connection,
            };

            // Simulation connections get SortIndex -10; the group nodes use -50 and -30.
            if (connection.Type == ConnectionType.Simulation)
                connectionNode.SortIndex = -10;

            if (accounts.Count > 0)
            {
                foreach (var account in accounts)
                {
                    TreeNode accountNode = this.GetAccountNode(account);
                    connectionNode.Nodes.Add(accountNode);

                    // Selecting during the build restores the caller's preselected account.
                    if (account.Equals(this.selectedAccount))
                        this.LookUpTree.SelectedNode = accountNode;
                }
            }
            else
            {
                connectionNode.Nodes.Add(new TreeNode("No accounts found at " + connection.Name));
            }

            parentNode.Nodes.Add(connectionNode);
        }

        /// <summary>
        /// Builds a display node tagged with the account. The name is passed through the privacy
        /// processor when account names are hidden, and each node gets its own 9pt icons font and a
        /// brush in the theme's primary text colour.
        /// </summary>
        private TreeNode GetAccountNode(Account account)
        {
            var accountName = account.GetCurrentName();
            if (Application.Instance.PrivacySettings.HideAccountName)
                accountName = Application.Instance.PrivacySettings.ProcessAccountName(accountName);

            var node = new TreeNode(accountName)
            {
                Tag = account,
                FontImageGlyph = account.IsLocked() ? LOCK_GLYPH : null,
                FontImageFont = new Font(Resources.Fonts.IconsFont10.FontFamily, 9f),
                FontImageBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.PrimaryTextColor),
            };

            return node;
        }

        /// <summary>
        /// A failed sort is logged and the recursion still continues into the children.
        /// </summary>
        protected static void TreeRecurciveSort(IHaveNodes parentNode)
        {
            try
            {
                parentNode.Nodes.Sort();
            }
            catch (Exception exc)
            {
                Core.Instance.Loggers.Log(exc, level: LoggingLevel.Error);
            }

            foreach (TreeNode node in parentNode.Nodes)
            {
                if (node.Nodes.Count > 0)
                {
                    AccountsLookupPlugin.TreeRecurciveSort(node);
                }
            }
        }

        private void OnFilterTextChanged(string elementId, object args)
        {
            // A null value becomes empty text, which shows all accounts.
            this.filterAccountText = args as string ?? string.Empty;
            this.PopulateTree();
        }

        private void OnExpandHeadNodeClick(object sender, EventArgs e)
        {
            // Level 1 expands only the root nodes.
            this.ExpandForLevel(1);
        }

        private void OnExpandFirstChildNode(object sender, EventArgs e)
        {
            // Level 2 expands root nodes and their children.
            this.ExpandForLevel(2);
        }

        private void OnCollapseAllClick(object sender, EventArgs e)
        {
            this.LookUpTree?.CollapseAll();
        }

        private void AccountDetailsButton_Click(object sender, EventArgs e)
        {
            this.IsAccountDetailsVisible = !this.IsAccountDetailsVisible;
        }

        /// <summary>
        /// Collapses everything first, so only nodes down to the given depth stay open.
        /// </summary>
        private void ExpandForLevel(int level)
        {
            if (this.LookUpTree == null)
                return;

            this.LookUpTree.SuspendDrawing = true;
            this.LookUpTree.CollapseAll();
            this.ExpandNodesForLevelRecurcive(this.LookUpTree, level, 0);

            this.LookUpTree.SuspendDrawing = false;
            this.LookUpTree.RedrawBuffer();
        }

        /// <summary>
        /// currentLevel counts depth from 0 and is raised on entry. With level 1 the root call
        /// reaches 1 and expands the root nodes; the nested calls reach 2 and stop. Leaf nodes are
        /// skipped.
        /// </summary>
        private void ExpandNodesForLevelRecurcive(IHaveNodes haveNodes, int level, int currentLevel)
        {
            if (haveNodes != null && haveNodes.Nodes.Count == 0)
                return;

            currentLevel++;
            if (currentLevel > level)
                return;

            foreach (TreeNode node in haveNodes.Nodes)
            {
                if (node.Nodes.Count == 0)
                    continue;

                this.LookUpTree.SetNodeCollapseState(node, false, false, false);
                this.ExpandNodesForLevelRecurcive(node, level, currentLevel);
            }
        }

        /// <summary>
        /// Returns null when the selected node holds something other than an Account.
        /// </summary>
        private Account GetSelectedAccount()
        {
            return this.GetSelectedAccount(this.LookUpTree.SelectedNode);
        }

        private Account GetSelectedAccount(TreeNode node)
        {
            return node.Tag as Account;
        }

        private void LookUpTree_SelectionChanged(object sender, EventArgs e)
        {
            PopulateAccountDetails();
        }

        private void LookUpTree_NodeDoubleClick(object sender, TreeNodeMouseEventArgs ev)
        {
            this.AplyAccountSelection();
        }

        /// <summary>
        /// Moves the selected account to the front of recentAccounts, removes an equal earlier
        /// entry, and then trims the list to MAXIMUM_COUNT_RECENT_ACCOUNTS.
        /// </summary>
        private void UpdateRecentAccounts()
        {
            if (!(this.LookUpTree?.SelectedNode?.Tag is Account selectedAccount))
                return;

            if (recentAccounts.Any(a => a.Equals(selectedAccount)))
                recentAccounts.Remove(selectedAccount);

            recentAccounts.Insert(0, selectedAccount);

            if (recentAccounts.Count > AccountsLookupPlugin.MAXIMUM_COUNT_RECENT_ACCOUNTS)
                recentAccounts.RemoveAt(recentAccounts.Count - 1);
        }

        /// <summary>
        /// Only a single right click on an account node opens a menu. The root node found by
        /// walking up decides the items: inside Favorites it offers removal, elsewhere adding to
        /// favorites, and inside Recent it also offers the two recent removals.
        /// </summary>
        private void LookUpTree_NodeAfterTextClicked(object sender, TreeNodeMouseEventArgs ev)
        {
            if (ev.Node.Tag is not Account || ev.Clicks != 1 || ev.Button != NativeMouseButtons.Right)
                return;

            TreeNode rootNode = ev.Node;
            while (rootNode.ParentNode != null)
                rootNode = rootNode.ParentNode;

            NativeContextMenu menu = new NativeContextMenu();
            if (rootNode.Tag.ToString() == FAVORITES)
                menu.Items.Add(this.CreateNativeMenuItemToRemove(ev.Node, favoriteAccounts, "Remove from favorites", FAVORITES));
            else
                menu.Items.Add(this.CreateNativeMenuItemToAddToFavorites(ev.Node));

            if (rootNode.Tag.ToString() == RECENT)
            {
                menu.Items.Add(this.CreateNativeMenuItemToRemove(ev.Node, recentAccounts, "Remove from recent", RECENT));
                menu.Items.Add(this.CreateNativeMenuItemToRemoveAll(ev.Node, recentAccounts, "Remove all from recent", RECENT));
            }

            this.ShowContextMenu(menu);
        }

        /// <summary>
        /// The action removes the account from the given list and its node from the group node, and
        /// hides the group once the list is empty.
        /// </summary>
        private NativeMenuItem CreateNativeMenuItemToRemove(TreeNode selectedNode, List<Account> accounts, string text, string rootNodeTagValue)
        {
            return new NativeMenuItem
            {
                Text = loc._(text, comment: "PresentationLayer\\Plug-ins\\Screens\\AccountsLookupPlugin\\AccountsLookupPlugin.cs"),
                Tag = selectedNode,
                Action = (NativeMenuItem item) =>
                {
                    TreeNode node = item.Tag as TreeNode;
                    Account accountForRemove = node?.Tag as Account;
                    accounts.Remove(accountForRemove);

                    // The group node is looked up by tag when the item is clicked; if it is gone,
                    // only the list changes.
                    TreeNode tNode = this.LookUpTree.Nodes.FindByTagValue(rootNodeTagValue) as TreeNode;
                    if (tNode == null)
                        return;

                    this.LookUpTree.SuspendDrawing = true;
                    tNode.Nodes.Remove(node);
                    tNode.Visible = accounts.Any();
                    this.LookUpTree.SuspendDrawing = false;
                    this.LookUpTree.RedrawBuffer();
                }
            };
        }

        /// <summary>
        /// The action clears the whole list and the group node and then hides the group.
        /// </summary>
        private NativeMenuItem CreateNativeMenuItemToRemoveAll(TreeNode selectedNode, List<Account> accounts, string text, string rootNodeTagValue)
        {
            return new NativeMenuItem
            {
                Text = loc._(text, comment: "PresentationLayer\\Plug-ins\\Screens\\AccountsLookupPlugin\\AccountsLookupPlugin.cs"),
                Tag = selectedNode,
                Action = (NativeMenuItem item) =>
                {
                    accounts.Clear();

                    TreeNode tNode = this.LookUpTree.Nodes.FindByTagValue(rootNodeTagValue) as TreeNode;
                    if (tNode == null)
                        return;

                    this.LookUpTree.SuspendDrawing = true;
                    tNode.Nodes.Clear();
                    tNode.Visible = false;
                    this.LookUpTree.SuspendDrawing = false;
                    this.LookUpTree.RedrawBuffer();
                }
            };
        }

        /// <summary>
        /// The action ignores an account already in favorites; otherwise it inserts it first in
        /// both the list and the group node and shows the group. The new node skips the search and
        /// connection filters until the next rebuild.
        /// </summary>
        private NativeMenuItem CreateNativeMenuItemToAddToFavorites(TreeNode node)
        {
            return new NativeMenuItem
            {
                Text = loc._("Add to favorites", comment: "PresentationLayer\\Plug-ins\\Screens\\AccountsLookupPlugin\\AccountsLookupPlugin.cs"),
                Tag = node,
                Action = (NativeMenuItem item) =>
                {
                    Account account = (item.Tag as TreeNode)?.Tag as Account;
                    if (favoriteAccounts.Contains(account))
                        return;

                    favoriteAccounts.Insert(0, account);

                    TreeNode tNode = this.LookUpTree.Nodes.FindByTagValue(FAVORITES) as TreeNode;
                    if (tNode != null)
                    {
                        tNode.Nodes.Insert(0, this.GetAccountNode(account));
                        tNode.Visible = true;
                    }

                    this.LookUpTree.SuspendDrawing = false;
                    this.LookUpTree.RedrawBuffer();
                }
            };
        }

        /// <summary>
        /// Uses the given account or, failing that, the selected one. It returns false without
        /// closing when neither exists. Otherwise it records the recent entry, calls the callback
        /// and closes the window.
        /// </summary>
        private bool AplyAccountSelection(Account account = null)
        {
            account = account ?? this.GetSelectedAccount();
            if (account == null)
                return false;

            // The recent entry is taken from the tree's selected node, not from the account
            // parameter.
            this.UpdateRecentAccounts();
            this.callBackAction?.Invoke(account);
            this.Window.Close();

            return true;
        }

        private void UpdateFilterButtonVisibility()
        {
            // The filter panel is shown only while the connection selector is visible.
            this.ShowFilterPanel = this.connectionSelectorViewController.Visible;
        }

        public override ConnectionDependency GetConnectionStateDependency()
        {
            return ConnectionDependency.TotalDependency;
        }

        /// <summary>
        /// Connecting states and a hidden window are ignored. Otherwise the selector, the filter
        /// panel and the tree are refreshed, and errors are logged instead of being thrown.
        /// </summary>
        public override void OnConnectionStateChanged(Connection connection, ConnectionStateChangedEventArgs e)
        {
            try
            {
                if (e.NewState == ConnectionState.Connecting)
                    return;

                if (!this.Window.IsVisibleNative)
                    return;

                this.connectionSelectorViewController.Populate();
                this.UpdateFilterButtonVisibility();
                this.PopulateTree();
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex, level: LoggingLevel.Error);
            }
        }

        private void UpdatePanelWidth()
        {
            // The "withSidebar" class follows the button's checked state rather than the
            // visibility field.
            this.Window.Browser.UpdateHtml("panel", this.accountDetailsButton.Checked ? HtmlAction.AddClass : HtmlAction.RemoveClass, "withSidebar");
        }

        /// <summary>
        /// An account node shows the panel and sets its CurrentAccount. A connection node shows the
        /// panel with its previous account. Any other selection hides it. Nothing happens unless
        /// the embedded plugin implements ICurrentAccount.
        /// </summary>
        private void PopulateAccountDetails()
        {
            if (this.AccountDetailsPlugin is ICurrentAccount selector)
            {
                if (this.LookUpTree?.SelectedNode?.Tag is Account account)
                {
                    selector.CurrentAccount = account;
                    this.AccountDetailsPlugin.Window.Layout.Visible = true;
                }
                else
                {
                    this.AccountDetailsPlugin.Window.Layout.Visible = this.LookUpTree?.SelectedNode?.Tag is Connection;
                }
            }
        }
    }
}
