/*
 * Runs the platform's top toolbar window, a full-width strip TOOLBAR_HEIGHT pixels tall whose HTML
 * elements are wired to child view controllers and to commands sent through
 * Application.Instance.SendCommand. Initialize builds and initializes most child controllers,
 * registers browser event handlers and fills the View toggles of the context menu. Populate then
 * attaches the remaining handlers, creates the hidden search field and populates the children, so
 * it must run after Initialize. OnAsyncTimer polls the clock and the active workspace's name and
 * lock state, and ticks the children, while update, template and trading-status events refresh
 * parts of the toolbar as they fire. Closing the window is intercepted to ask for confirmation;
 * once the user confirms, a flag lets the repeated close exit the application.
 */
extern alias Host;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding.Mvvm;
using ControlCenter.TickerTape;
using ControlCenter.ViewControllers;
using TradingPlatform.PresentationLayer;
using Host::TradingPlatform.PresentationLayer;
using Application = Host::TradingPlatform.PresentationLayer.Application;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;

namespace ControlCenter
{
    public sealed class ControlCenter : TradingPlatform.PresentationLayer.Plugins.Plugin
    {
        /// <summary>
        /// Last workspace name written to the page; OnAsyncTimer compares the live name against it
        /// so the name HTML is rewritten only when it differs.
        /// </summary>
        private string activeWorkspaceName = string.Empty;
        /// <summary>
        /// Backing flags for the visibility properties further down; they start true, and only the
        /// property setters push a value to the page.
        /// </summary>
        private bool isGeneralSettingsButtonVisible = true;
        private bool isTimeZoneButtonVisible = true;
        private bool isHelpCenterButtonVisible = true;
        private bool isFavoritePluginButtonsVisible = true;
        /// <summary>
        /// Child controllers stay null until Initialize creates them, except the search field,
        /// which Populate creates.
        /// </summary>
        private TickerTapeViewController? tickerTapeViewController;
        /// <summary>
        /// Created in Populate rather than Initialize, so Localize and the key-press handler rely
        /// on Populate having run first.
        /// </summary>
        private SearchPluginsViewController? mainSearchFieldController;
        private ButtonViewController? lockTradingController;
        private ButtonViewController? zalvimexAlertsController;
        private ButtonViewController? workspaceController;
        private FavoriteConnectionsHolderViewController? connectionsHolder;
        private NotificationCenterButtonViewController? notificationCenterButtonViewController;
        private UserManagerButtonViewController? userManagerButtonViewController;
        /// <summary>
        /// Declared non-nullable but only assigned in Initialize; Dispose still reaches it through
        /// a null-conditional call.
        /// </summary>
        private StatusBarViewController statusBarViewController;
        private TimeSyncStateController? timeSyncStateController;
        private ContextMenuManager? contextMenuManager;
        /// <summary>
        /// Cached lock state of the active workspace; OnAsyncTimer calls UpdateWorkspaceState only
        /// when the live value differs, and UpdateWorkspaceState stores the new value here.
        /// </summary>
        private bool isActiveWorkspaceLocked;
        /// <summary>
        /// Starts false, unlike the other visibility flags; the IsTickerTapeControllerVisible
        /// setter is what actually shows or hides the tape and its container.
        /// </summary>
        private bool isTickerTapeControllerVisible;

        /// <summary>
        /// Height in pixels of the toolbar window; DefaultSize uses it, and the sidebar opens this
        /// far below the saved window location.
        /// </summary>
        internal const int TOOLBAR_HEIGHT = 52;
        /// <summary>
        /// Upper bound on workspaces: at 20 or more, the context menu omits "Create new" and the
        /// workspace manager gets AllowNewWorkspace set to false.
        /// </summary>
        private const int MAX_WORKSPACES = 20;
        /// <summary>
        /// Element ids in the toolbar's HTML used with UpdateHtml and AddEventHandler; note the
        /// ticker tape container's id is midBlock.
        /// </summary>
        private const string ID_FAVORITES_PLAGINS = "favoritesPlugins";
        private const string ID_GENERAL_SETTINGS = "general_settings";
        private const string ID_HELP_CENTER = "help_center";
        private const string ID_MITANO_LOGO = "mitaNo-logo";
        private const string ID_PLATFORM_TIME = "platform-time";
        private const string ID_SELECTED_TIME_ZONE = "selected-time-zone";
        private const string ID_SYNC_TIME_STATE_ICON = "sync-time-state";
        private const string ID_TICKER_TAPE_CONTAINER = "midBlock";

        /// <summary>
        /// Describes the plugin to the host: its title comes from the branding's application name,
        /// and the window is a headerless, non-resizable control panel that is placed manually and
        /// can stick to the left screen border.
        /// </summary>
        public static PluginInfo GetInfo()
        {
            return new PluginInfo
            {
                Name = "ControlCenter",
                Title = Application.Instance.BrandingInformation.ApplicationName,
                HelpURL = "https://help.mitano.com/getting-started/control-center",

                WindowParameters = new NativeWindowParameters //параметры окна(для всех окон в платформе)
                {
                    AllowsTransparency = true,
                    ResizeMode = NativeResizeMode.NoResize, // нельзя растягивать
                    StickingEnabled = StickyWindowBehavior.LeftScreenBorder, // разрешить прилипание окон
                    WindowDefaultPositionType = NativeWindowDefaultPositionType.Manual,
                    WindowStyle = NativeWindowStyle.Normal,
                    PluginType = PluginType.Window,
                    IsControlPanel = true,
                    HeaderVisible = false,
                },
            };
        }

        /// <summary>
        /// Static, so the value is shared across instances; the Settings getter overwrites it on
        /// every read, and Populate hands it to the context menu manager and the ticker tape.
        /// </summary>
        public static IList<SettingItem> GeneralSettings { get; set; }

        /// <summary>
        /// Width follows the working area of the screen that holds the saved window location, and
        /// height is fixed at TOOLBAR_HEIGHT; for example, a saved location on a 1920-wide
        /// secondary screen gives 1920 x 52.
        /// </summary>
        public override Size DefaultSize
        {
            get
            {
                // With no saved bounds yet, the toolbar spans the primary screen's working area.
                if (Application.Instance.SettingsManager.ActiveWindowBound.IsEmpty)
                    return new Size(this.Window.Screen.PrimaryScreen.WorkingArea.Width, TOOLBAR_HEIGHT);

                // Picks the screen whose bounds contain the saved location and falls back to the
                // primary screen when none does, for example after a monitor is unplugged.
                NativeScreen screen = this.Window.Screen.AllScreens
                    .SingleOrDefault(s => s.Bounds.Contains(Application.Instance.SettingsManager.ActiveWindowBound.Location)) ?? this.Window.Screen.PrimaryScreen;

                return new Size(screen.WorkingArea.Width, TOOLBAR_HEIGHT);
            }
        }

        /// <summary>
        /// Runs base setup first and then wires everything that Populate and the timer later rely
        /// on, so nothing here may depend on Populate.
        /// </summary>
        public override void Initialize()
        {
            base.Initialize();

            // The list must exist before anything can call PopulatePlugins, including the
            // templates-updated event subscribed at the end of this method.
            this.FavoritePluginControllers = new List<PluginIconSmallViewController>();
            // Restores the last position from the saved bounds; Window_LocationChangedNative is
            // what keeps those bounds up to date.
            this.Window.Position = Application.Instance.SettingsManager.ActiveWindowBound.Location;
            // Every close passes through Window_Closing, which may cancel it to ask for
            // confirmation.
            this.Window.ClosingNative += this.Window_Closing;

            this.Window.LocationChangedNative += this.Window_LocationChangedNative;

            // Binds page elements to handlers by element id and DOM event name; the startBar
            // right-click opens the toolbar context menu.
            this.Window.Browser.AddEventHandler(ID_GENERAL_SETTINGS, "onmousedown", this.OnGeneralSettingsButtonMouseDown);
            this.Window.Browser.AddEventHandler(ID_HELP_CENTER, "onmousedown", this.OnHelpCenterButtonMouseDown);
            this.Window.Browser.AddEventHandler("startBar", "oncontextmenu", this.ShowContextMenu);

            // Each child controller gets the shared browser and is initialized right away; their
            // Populate calls come later, in Populate.
            this.connectionsHolder = new FavoriteConnectionsHolderViewController(this.Window.Browser);
            this.connectionsHolder.Initialize();

            this.tickerTapeViewController = new TickerTapeViewController(this.Window.Browser);
            this.tickerTapeViewController.Initialize();

            this.timeSyncStateController = new TimeSyncStateController(this.Window.Browser, ID_SYNC_TIME_STATE_ICON);
            this.timeSyncStateController.Initialize();

            this.notificationCenterButtonViewController = new NotificationCenterButtonViewController(this.Window.Browser);
            this.notificationCenterButtonViewController.Initialize();
            // Keeps the logo's update badge in step with the updates manager; Dispose removes this
            // subscription.
            Application.Instance.UpdatesManager.StateChanged += UpdatesManager_StateChanged;


            // Creates the lock-trading and workspace buttons, which the View toggles below read
            // and write through their Visible properties.
            InitializeLockTrading();
            InitializeZalvimexAlerts();
            InitializeWorkspaceController();

            this.userManagerButtonViewController = new UserManagerButtonViewController(this.Window.Browser, "user_manager");
            this.userManagerButtonViewController.Initialize();

            // Each ToolbarItem pairs a getter and a setter for one toolbar part, so the View
            // submenu can show a check state and toggle that part.
            this.contextMenuManager = new ContextMenuManager();
            contextMenuManager.AddItem(new ToolbarItem("FavorivePanels", loc.key("Favorite panels"))
            {
                GetVisibleState = () => this.IsFavoritePluginButtonsVisible,
                SetVisibility = (isVisible) => this.IsFavoritePluginButtonsVisible = isVisible,
            });

            contextMenuManager.AddItem(new ToolbarItem("TickerTape", loc.key("Ticker tape"))
            {
                GetVisibleState = () => this.IsTickerTapeControllerVisible,
                SetVisibility = (isVisible) => this.IsTickerTapeControllerVisible = isVisible,
            });

            // These lambdas dereference the controllers only when invoked, so the controllers just
            // need to exist before the menu is used.
            contextMenuManager.AddItem(new ToolbarItem("LockTrading", loc.key("Lock trading"))
            {
                GetVisibleState = () => this.lockTradingController.Visible,
                SetVisibility = (isVisible) => this.lockTradingController.Visible = isVisible,
            });

            contextMenuManager.AddItem(new ToolbarItem("Workspaces", loc.key("Workspaces"))
            {
                GetVisibleState = () => this.workspaceController.Visible,
                SetVisibility = (isVisible) => this.workspaceController.Visible = isVisible,
            });

            contextMenuManager.AddItem(new ToolbarItem("Connections", loc.key("Connections"))
            {
                GetVisibleState = () => this.connectionsHolder.Visible,
                SetVisibility = (isVisible) => this.connectionsHolder.Visible = isVisible,
            });

            contextMenuManager.AddItem(new ToolbarItem("NotificationsCenter", loc.key("Notifications center"))
            {
                GetVisibleState = () => this.notificationCenterButtonViewController.Visible,
                SetVisibility = (isVisible) => this.notificationCenterButtonViewController.Visible = isVisible,
            });

            contextMenuManager.AddItem(new ToolbarItem("GeneralSettings", loc.key("General settings"))
            {
                GetVisibleState = () => this.IsGeneralSettingsButtonVisible,
                SetVisibility = (isVisible) => this.IsGeneralSettingsButtonVisible = isVisible,
            });

            contextMenuManager.AddItem(new ToolbarItem("TimeZones", loc.key("Timezones"))
            {
                GetVisibleState = () => this.IsTimeZoneButtonVisible,
                SetVisibility = (isVisible) => this.IsTimeZoneButtonVisible = isVisible,
            });

            contextMenuManager.AddItem(new ToolbarItem("HelpCenter", loc.key("Help Center"))
            {
                GetVisibleState = () => this.IsHelpCenterButtonVisible,
                SetVisibility = (isVisible) => this.IsHelpCenterButtonVisible = isVisible,
            });

            // Created after the menu items; it is ticked from OnAsyncTimer but has no Populate
            // call in Populate.
            this.statusBarViewController = new StatusBarViewController(this.Window.Browser);
            this.statusBarViewController.Initialize();

            // A changed template list can change which favorites exist, so the whole favorites
            // strip is rebuilt.
            Application.Instance.TemplatesManager.OnTemplatesListUpdated += () => this.PopulatePlugins();
            Core.Instance.OnTradingStatusChanged += Instance_OnTradingStatusChanged;
        }

        /// <summary>
        /// Records a screen's working area as the active window bound only when the window's
        /// top-left sits exactly on that area's top-left corner; any other position leaves the
        /// saved bound as it is.
        /// </summary>
        private void Window_LocationChangedNative(INativeWindow obj)
        {
            Point position = this.Window.Position;
            foreach (NativeScreen screen in this.Window.Screen.AllScreens)
            {
                if (screen.WorkingArea.Left == position.X && screen.WorkingArea.Top == position.Y)
                {
                    // Skips the write when the bound already matches, so repeated location events
                    // on the same screen do not reassign the setting.
                    if (Application.Instance.SettingsManager.ActiveWindowBound == screen.WorkingArea)
                        break;
                    Application.Instance.SettingsManager.ActiveWindowBound = screen.WorkingArea;
                    break;
                }
            }
        }

        /// <summary>
        /// The logo gets the "update" class and a tooltip only while an update is available and the
        /// user has not been told; any other state removes both.
        /// </summary>
        private void UpdatesManager_StateChanged()
        {
            if (Application.Instance.UpdatesManager.State == VersionManagerState.UpdateAvailable &&
               !Application.Instance.UpdatesManager.UserInformedAboutUpdate)
            {
                this.Window.Browser.UpdateHtml(ID_MITANO_LOGO, HtmlAction.AddCssClass, "update");
                this.Window.Browser.UpdateHtml(ID_MITANO_LOGO, HtmlAction.UpdateTooltip, "New update is available");
            }
            else
            {
                this.Window.Browser.UpdateHtml(ID_MITANO_LOGO, HtmlAction.RemoveCssClass, "update");
                this.Window.Browser.UpdateHtml(ID_MITANO_LOGO, HtmlAction.UpdateTooltip, string.Empty);
            }
        }

        /// <summary>
        /// Child controllers are disposed with null-conditional calls, so a plugin whose Initialize
        /// did not finish can still be disposed.
        /// </summary>
        public override void Dispose()
        {
            Application.Instance.UpdatesManager.StateChanged -= UpdatesManager_StateChanged;
            this.connectionsHolder?.Dispose();
            this.notificationCenterButtonViewController?.Dispose();
            this.timeSyncStateController?.Dispose();
            this.userManagerButtonViewController?.Dispose();
            this.tickerTapeViewController?.Dispose();
            this.statusBarViewController?.Dispose();
            base.Dispose();
        }

        /// <summary>
        /// Attaches the close, minimize and logo handlers, builds the search field, fills the time
        /// zone label and favorites, populates the child controllers, and finally applies the
        /// stored GeneralSettings.
        /// </summary>
        public override void Populate(PluginParameters? args = null)
        {
            this.Window.Browser.AddEventHandler("window_close", "onmousedown", this.OnCloseClick);
            this.Window.Browser.AddEventHandler("window_minimize", "onmousedown", this.OnMinimizeClick);
            this.Window.Browser.AddEventHandler(ID_MITANO_LOGO, "onmousedown", this.OnSidebarButtonMouseDown);

            // PopulatePlugins is handed to the search field as a callback so it can refresh the
            // favorites strip.
            this.mainSearchFieldController = new SearchPluginsViewController(this.Window.Browser, "search_field", this.PopulatePlugins);
            this.mainSearchFieldController.Initialize();
            this.mainSearchFieldController.Populate();
            this.mainSearchFieldController.KeyPress += this.MainSearchFieldController_KeyPress;
            // The search field starts hidden; pressing Enter in it is handled by
            // MainSearchFieldController_KeyPress.
            this.mainSearchFieldController.Visible = false;
            this.Window.Browser.AddEventHandler("bind_it", "onmousedown", this.BindPluggins);

            // Writes the current time zone's short name once up front; later changes come through
            // the time zone popup's UPDATE_ACTION.
            this.OnTimeZoneChanged();
            this.Window.Browser.AddEventHandler(ID_PLATFORM_TIME, "onclick", this.OnChangeTimeZoneClick);

            // Builds the favorites first; it ends by calling connectionsHolder.CheckBorders, so
            // connectionsHolder must already be initialized.
            this.PopulatePlugins();
            this.connectionsHolder.Populate();
            this.tickerTapeViewController.Populate();
            this.timeSyncStateController.Populate();
            this.notificationCenterButtonViewController.Populate();
            this.userManagerButtonViewController.Populate();

            // Feeds the static settings back into the parts that own them; if the getter has never
            // been read, GeneralSettings may still be null here.
            this.contextMenuManager.SetSettings(GeneralSettings);
            this.tickerTapeViewController.Settings = GeneralSettings;
        }

        /// <summary>
        /// The getter concatenates the context menu manager's items with the ticker tape's items,
        /// and needs Initialize to have created contextMenuManager.
        /// </summary>
        public override IList<SettingItem> Settings
        {
            get
            {
                List<SettingItem> settings = new List<SettingItem>();

                settings.AddRange(this.contextMenuManager.Settings);

                if (this.tickerTapeViewController != null)
                    settings.AddRange(this.tickerTapeViewController.Settings);

                // Reading the settings also refreshes the static GeneralSettings, which Populate
                // later reapplies.
                GeneralSettings = settings;

                return settings;
            }
            set
            {
                // Only the base class and the context menu manager receive the assigned list; the
                // ticker tape receives its settings in Populate.
                base.Settings = value;
                this.contextMenuManager.Settings = value;
            }
        }

        /// <summary>
        /// Rebuilds the favorites strip from scratch: it disposes the old icon controllers, clears
        /// the container, then creates one controller per matching plugin or template.
        /// </summary>
        private void PopulatePlugins()
        {
            foreach (var controller in this.FavoritePluginControllers)
            {
                // Unsubscribes before disposing so an old controller can no longer trigger another
                // rebuild.
                controller.UpdateFavoritePlugins -= this.ControllerOnFavoriteStatusUpdated;
                controller.Dispose();
            }
            this.FavoritePluginControllers.Clear();
            // Empties the container so the new controllers' HTML does not pile on top of the old
            // markup.
            this.Window.Browser.UpdateHtml(ID_FAVORITES_PLAGINS, HtmlAction.InnerHtml, "");

            // Keeps items that allow manual creation, are marked favorite, and are not hidden by
            // branding under "Plugins".
            List<IPluginInfoBase> platformPlugins = Application.Instance.PluginsAndTemplates
                .Where(p => p.CustomProperties.ContainsKey("ALLOW_MANUAL_CREATION"))
                .Where(p => p.IsFavorite)
                .Where(p => !Application.Instance.BrandingInformation.IsItemHidden("Plugins", p.Name))
                .ToList();
            // List.Sort with no comparer uses the items' own IComparable ordering.
            platformPlugins.Sort();

            foreach (IPluginInfoBase plugin in platformPlugins)
            {
                PluginIconSmallViewController controller = new PluginIconSmallViewController(this.Window.Browser, plugin);
                controller.Initialize();
                controller.Populate();
                controller.UpdateFavoritePlugins += this.ControllerOnFavoriteStatusUpdated;
                this.FavoritePluginControllers.Add(controller);
            }

            // The favorites width has just changed, so the connections holder rechecks its
            // borders.
            this.connectionsHolder.CheckBorders();
        }

        /// <summary>
        /// Any icon's favorite toggle rebuilds the whole strip instead of editing a single icon.
        /// </summary>
        private void ControllerOnFavoriteStatusUpdated()
        {
            this.PopulatePlugins();
        }

        /// <summary>
        /// Each tick refreshes the clock, then redraws the workspace lock or name only when it
        /// differs from the cached value, then ticks the child controllers.
        /// </summary>
        public override void OnAsyncTimer()
        {
            base.OnAsyncTimer();
            this.UpdateTime();

            // Without an active workspace the workspace checks are skipped, and the cached values
            // stay as they were.
            if (Application.Instance.ActiveWorkspace != null)
            {
                if (Application.Instance.ActiveWorkspace.Locked != this.isActiveWorkspaceLocked)
                    this.UpdateWorkspaceState();

                if (Application.Instance.ActiveWorkspace.Name != this.activeWorkspaceName)
                    this.UpdateWorkspaceName();
            }

            this.notificationCenterButtonViewController?.AsyncUpdate();
            this.userManagerButtonViewController?.AsyncTick();
            this.statusBarViewController?.AsyncTick();
            this.timeSyncStateController?.AsyncTick();
        }

        /// <summary>
        /// When search field changed and value is valid - immediately open found plugin/template
        /// </summary>
        private void MainSearchFieldController_KeyPress(string elementId, object args)
        {
            // Only an Enter key reported in a dictionary payload is acted on; the payload's "key"
            // entry is compared as a string.
            if (args is Dictionary<string, object> dict && dict["key"].ToString() == "Enter")
            {
                // The text "*console#", matched case-insensitively with the invariant culture,
                // opens the console plugin; any other text is ignored here.
                if (!string.IsNullOrEmpty(this.mainSearchFieldController.Text) && this.mainSearchFieldController.Text.Equals("*console#", StringComparison.InvariantCultureIgnoreCase))
                {
                    Application.Instance.SendCommand(new ApplicationCommandOpenPlugin("ConsolePlugin"));

                    // closing search plugin
                    this.mainSearchFieldController?.SearchPlugin?.Window?.Close();
                }
            }
        }

        /// <summary>
        /// Runs the checks in a fixed order: open orders or positions, then local orders, then the
        /// general confirmation setting; the first that applies cancels the close and shows a
        /// message box.
        /// </summary>
        private void Window_Closing(NativeCancelEventArgs e)
        {
            string message = string.Empty;
            // Orders.Length sets the flag named havePositions and Positions.Length sets
            // haveOrders; the messages below are chosen to match those counts.
            bool havePositions = Core.Instance.Orders.Length > 0;
            bool haveOrders = Core.Instance.Positions.Length > 0;
            bool haveLocalOrders = Core.Instance.LocalOrders.Any();


            // Both counts non-zero gives the combined text; only the first flag gives the orders
            // text; only the second gives the positions text.
            if (havePositions && haveOrders)
                message = loc._("Active Orders and Positions Detected for Your Account. Please make sure you cancel orders and close positions if you finished trading activity. You can see orders on the Working Orders Panel and positions on the Positions Panel. Continue closing application?");
            else if (havePositions)
                message = loc._("Active Orders Detected for Your Account. Please make sure you cancel your orders if you finished your trading activity. You can see your orders on the Working Orders Panel.<br><br>Continue closing application?");
            else if (haveOrders)
                message = loc._("Positions Detected for Your Account. Please make sure you close your positions if you finished your trading activity. You can see your positions on the Positions Panel.<br><br>Continue closing application?");

            // With orders or positions but the flag already set, this branch falls through to the
            // plain confirmation check, which the same flag also skips, so the window exits.
            if (havePositions || haveOrders)
            {
                // Once a Yes answer has set this flag, the close that the callback triggers skips
                // every prompt and reaches the exit command.
                if (!Application.Instance.AllowCloseApplicationWithoutConfirmation)
                {
                    MessageBoxParameters messageBoxParams = new MessageBoxParameters
                    {
                        Message = message,
                        Buttons = MessageBoxButton.YesNo,
                        AllowShowNextTime = false,
                    };
                    // A Yes answer logs the current counts, sets the bypass flag and closes the
                    // window again, which runs this handler a second time.
                    messageBoxParams.Callback = (MessageBoxResult obj) =>
                    {
                        if (obj == MessageBoxResult.Yes)
                        {
                            Core.Instance.Loggers.Log($"User confirmed application closing with {Core.Instance.Orders.Length} active orders and {Core.Instance.Positions.Length} positions");
                            Application.Instance.AllowCloseApplicationWithoutConfirmation = true;
                            this.Window.Close();
                        }
                    };

                    // All three prompts share the "mainwindowclosing" key when shown.
                    Application.Instance.Notifications.ShowMessageBox(messageBoxParams, "mainwindowclosing");

                    // Cancels this close at once because the dialog answers later through the
                    // callback; without this, the window would close before the user answers.
                    e.Cancel = true;
                    return;
                }
            }
            else if (haveLocalOrders && !Application.Instance.AllowCloseApplicationWithoutConfirmation)
            {
                // Reached only with no orders and no positions, so local orders alone get their
                // own warning.
                MessageBoxParameters messageBoxParams = new MessageBoxParameters
                {
                    Message = "Local Orders detected for Your Account. They will be permanently deleted. Do you want to continue?",
                    Buttons = MessageBoxButton.YesNo,
                    AllowShowNextTime = false,
                };
                messageBoxParams.Callback = (MessageBoxResult obj) =>
                {
                    if (obj == MessageBoxResult.Yes)
                    {
                        // The flag lets the re-entrant close pass the local-orders and plain
                        // confirmation checks.
                        Application.Instance.AllowCloseApplicationWithoutConfirmation = true;
                        this.Window.Close();
                    }
                };

                Application.Instance.Notifications.ShowMessageBox(messageBoxParams, "mainwindowclosing");

                e.Cancel = true;
                return;
            }

            // Asks for confirmation only while ConfirmApplicationClose is on; NotShowNextTime
            // therefore starts false.
            if (Application.Instance.SettingsManager.ConfirmApplicationClose && !Application.Instance.AllowCloseApplicationWithoutConfirmation)
            {
                MessageBoxParameters messageBoxParams = new MessageBoxParameters
                {
                    Message = loc._("Close application ?"),
                    Buttons = MessageBoxButton.YesNo,
                    AllowShowNextTime = true,
                    NotShowNextTime = !Application.Instance.SettingsManager.ConfirmApplicationClose,
                };
                messageBoxParams.Callback = (MessageBoxResult obj) =>
                {
                    // Runs on either answer, so ticking "don't show" saves the setting even if the
                    // user chooses No.
                    Application.Instance.SettingsManager.SetSettingValue("ConfirmApplicationClose", !messageBoxParams.NotShowNextTime);

                    if (obj == MessageBoxResult.Yes)
                    {
                        Application.Instance.AllowCloseApplicationWithoutConfirmation = true;
                        this.Window.Close();
                    }
                };

                Application.Instance.Notifications.ShowMessageBox(messageBoxParams, "mainwindowclosing");

                e.Cancel = true;
                return;
            }

            // The exit command is reached only when no prompt applied or the bypass flag was
            // already set.
            Application.Instance.SendCommand(new ApplicationCommandExitApplication());
        }

        /// <summary>
        /// Refreshes tooltips and child texts for the current language; it dereferences the search
        /// field and the children directly, so it needs Initialize and Populate to have run.
        /// </summary>
        public override void Localize()
        {
            base.Localize();
            this.mainSearchFieldController.Localize();

            foreach (var favoritePlugin in this.FavoritePluginControllers)
                favoritePlugin.Localize();

            // UpdateLockTradingState chooses between the lock and unlock tooltip, so calling it
            // also localizes the text.
            if (this.lockTradingController != null)
                UpdateLockTradingState();

            if (zalvimexAlertsController != null)
                zalvimexAlertsController.Tooltip = loc._("P/L alerts");

            // UpdateWorkspaceState rewrites the lock icon classes, which also syncs the cached
            // lock flag.
            if (workspaceController != null)
            {
                workspaceController.Tooltip = loc._("Workspaces");
                UpdateWorkspaceState();
            }

            this.connectionsHolder.Tooltip = loc._("Favorite connections");

            this.notificationCenterButtonViewController.Localize();
            this.timeSyncStateController.Localize();

            this.tickerTapeViewController?.Localize();

            // Plain page elements have no controller, so their tooltips are written straight into
            // the HTML.
            this.Window.Browser.UpdateHtml(ID_GENERAL_SETTINGS, HtmlAction.UpdateTooltip, loc._("General settings"));
            this.Window.Browser.UpdateHtml(ID_HELP_CENTER, HtmlAction.UpdateTooltip, loc._("Help Center"));
            this.Window.Browser.UpdateHtml(ID_PLATFORM_TIME, HtmlAction.UpdateTooltip, loc._("Timezones"));
            this.Window.Browser.UpdateHtml("window_close", HtmlAction.UpdateTooltip, loc._("Close"));
            this.Window.Browser.UpdateHtml("window_minimize", HtmlAction.UpdateTooltip, loc._("Minimize"));
        }

        /// <summary>
        /// Helps to bind technical plugins
        /// </summary>
        private void BindPluggins(string elementId, object args)
        {
            // Opening the plugin is queued on the application dispatcher instead of running inside
            // the browser event.
            Application.Instance.Dispatcher.InvokeAsync(() =>
            {
                Application.Instance.SendCommand(new ApplicationCommandOpenPlugin("BinderPlugin"));
                return true;
            });
        }

        /// <summary>
        /// Builds the toolbar's right-click menu fresh each time, so check marks reflect the state
        /// at the moment it opens.
        /// </summary>
        private void ShowContextMenu(string elementId, object args = null)
        {
            // Workspaces are ordered by name length and then by name, so Workspace2 comes before
            // Workspace10; each item is checked when active and switches workspaces by Id.
            var contextMenu = new NativeContextMenu();

            // workspace item
            List<NativeMenuItem> workspaceItems = (from w in Application.Instance.Workspaces.OrderBy(w => w.Name.Length).ThenBy(w => w.Name)
                                                   select new NativeMenuItem { Text = w.Name, Tag = w, IsCheckable = true, Checked = w.IsActive, Action = _ => Application.Instance.SendCommand(new ApplicationCommandSetWorkspace { WorkspaceId = w.Id }) }).ToList();

            workspaceItems.Add(new NativeMenuSeparator());
            // Reads ActiveWorkspace.Locked when the menu is built, so an active workspace has to
            // exist.
            workspaceItems.Add(new NativeMenuItem { Text = loc._("Lock modification"), IsCheckable = true, Checked = Application.Instance.ActiveWorkspace.Locked, Action = _ => Application.Instance.SendCommand(new ApplicationCommandLockWorkspace()) });
            workspaceItems.Add(new NativeMenuItem { Text = loc._("Rename"), Action = _ => Application.Instance.SendCommand(new ApplicationCommandRenameWorkspace()) });
            workspaceItems.Add(new NativeMenuItem { Text = loc._("Save"), Action = _ => Application.Instance.SendCommand(new ApplicationCommandSaveWorkspace()) });
            workspaceItems.Add(new NativeMenuItem { Text = loc._("Save as"), Action = _ => Application.Instance.SendCommand(new ApplicationCommandSaveAsWorkspace()) });

            // The default name is computed inside the action, so it reflects the workspaces that
            // exist when "Create new" is clicked.
            if (Application.Instance.Workspaces.Length < MAX_WORKSPACES)
                workspaceItems.Add(new NativeMenuItem { Text = loc._("Create new"), Action = _ => Application.Instance.SendCommand(new ApplicationCommandOpenPlugin("NewWorkspacePlugin", new PluginParameters().Add("PARAMETER", this.GetDefaultWorkspaceName()))) });

            // The View submenu comes from the ToolbarItem toggles registered in Initialize.
            contextMenu.Items.Add(new NativeMenuItem { Items = contextMenuManager.GetContextMenuItems(), Text = loc._("View") });
            contextMenu.Items.Add(new NativeMenuSeparator());
            contextMenu.Items.Add(new NativeMenuItem { Text = loc._("Edit Ticker tape"), Action = _ => tickerTapeViewController?.ShowTickerTapeSettingScreen() });
            // Shown checked only when the trading status is exactly Locked; clicking it sends the
            // same toggle command as the toolbar button.
            contextMenu.Items.Add(new NativeMenuItem { Text = loc._("Lock trading"), IsCheckable = true, Checked = Core.Instance.TradingStatus == TradingStatus.Locked, Action = _ => LockTradingController_Click(null, null) });
            contextMenu.Items.Add(new NativeMenuItem { Text = loc._("Notifications"), Action = _ => Application.Instance.SendCommand(new ApplicationCommandOpenPlugin("NotificationCenterPlugin", new PluginParameters("PARAMETER", Application.Instance.SettingsManager.ActiveWindowBound))) });
            // Opens the connection screen for the first known connection info, or with null when
            // there is none.
            contextMenu.Items.Add(new NativeMenuItem { Text = loc._("Connections"), Action = _ => connectionsHolder.OpenConnectionScreen(Core.Instance.Connections.ConnectionsInfo.FirstOrDefault()) });
            contextMenu.Items.Add(new NativeMenuItem { Text = loc._("Workspaces"), Items = workspaceItems });
            contextMenu.Items.Add(new NativeMenuItem { Text = loc._("General settings"), Action = _ => OnGeneralSettingsButtonMouseDown(null, null) });

            base.ShowContextMenu(contextMenu);
        }

        /// <summary>
        /// Opens the settings screen over the settings manager under the "General settings" marker;
        /// the context menu reuses this handler with null arguments.
        /// </summary>
        private void OnGeneralSettingsButtonMouseDown(string elementId, object args)
        {
            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin("SettingsScreenPlugin",
                parameters: new PluginParameters("ICUSTOMIZABLE", Application.Instance.SettingsManager)
                    .Add("TITLE", "General settings"), marker: "General settings"));
        }

        /// <summary>
        /// Builds a help menu from the branding's help links and opens it through the context menu
        /// plugin.
        /// </summary>
        private void OnHelpCenterButtonMouseDown(string elementId, object args)
        {
            List<NativeMenuItem> menuItems = new List<NativeMenuItem>();

            foreach (var link in Application.Instance.BrandingInformation.HelpLinks!)
            {
                // A link flagged as separator gets a separator placed before it, and the link
                // itself is still added.
                if (link.Separator)
                    menuItems.Add(new NativeMenuSeparator());

                // Each item opens its own link's URL in the external browser, because the foreach
                // variable is captured per iteration.
                menuItems.Add(new NativeMenuItem { Text = link.Text, Action = (NativeMenuItem _) => Application.Instance.Environment.OpenInExternalBrowser(link.URL) });
            }

            NativeContextMenu contextMenu = new NativeContextMenu { MenuType = ContextMenuType.Help, Items = menuItems };
            // The menu's position is passed as set on a freshly built NativeContextMenu.
            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin("ContextMenuPlugin", parameters: new PluginParameters("PARAMETER", contextMenu).Add("POSITION", contextMenu.Position)));
        }

        /// <summary>
        /// Opens the sidebar just under the toolbar on the dispatcher and passes it a copy of all
        /// plugins and templates, the update flag and the favorites refresh action.
        /// </summary>
        private void OnSidebarButtonMouseDown(string elementId, object args)
        {
            Application.Instance.Dispatcher.InvokeAsync(() =>
            {
                // The saved bound's location plus DefaultSize.Height; for example, a bound at (0,
                // 0) opens the sidebar at (0, 52).
                Point origin = Application.Instance.SettingsManager.ActiveWindowBound.Location;
                origin.Y += this.DefaultSize.Height;
                // haveUpdate is true for UpdateAvailable, Ready, Downloading and UpdateFailed, and
                // false for any other state.
                Application.Instance.CreatePlugin("SideBarPlugin",
                    new PluginParameters("POSITION", origin) // plugin launch position
                        .Add("PARAMETERS_LIST", new List<IPluginInfoBase>(Application.Instance.PluginsAndTemplates)) //combine marcos and plugins for side bar
                        .Add("haveUpdate", Application.Instance.UpdatesManager.State is VersionManagerState.UpdateAvailable or VersionManagerState.Ready or VersionManagerState.Downloading or VersionManagerState.UpdateFailed) // to hightlight updates button
                        .Add("UPDATE_ACTION", new Action(this.PopulatePlugins))); // to update favorites after edit
                return true;
            });
        }

        /// <summary>
        /// Goes through Window_Closing like any other close.
        /// </summary>
        private void OnCloseClick(string elementId, object args = null)
        {
            this.Window.Close();
        }

        /// <summary>
        /// The state change is queued through the window's InvokeAsync instead of being set inside
        /// the browser event.
        /// </summary>
        private void OnMinimizeClick(string elementId, object args = null)
        {
            this.Window.InvokeAsync(() =>
            {
                this.Window.WindowState = NativeWindowState.Minimized;
                return true;
            });

        }

        /// <summary>
        /// Marks Enter as handled before the base class sees it; every other key passes through
        /// unchanged.
        /// </summary>
        public override void OnKeyDown(NativeKeyEventArgs ev)
        {
            if (ev.Key == NativeKey.Enter)
            {
                ev.Handled = true;
            }

            base.OnKeyDown(ev);
        }


        #region Workspace managment
        /// <summary>
        /// Creates the workspace button, subscribes its click, then writes the current name and
        /// lock icons so the first timer tick finds the caches already filled.
        /// </summary>
        private void InitializeWorkspaceController()
        {
            this.workspaceController = new ButtonViewController(this.Window.Browser, "workspaces");
            this.workspaceController.Initialize();
            this.workspaceController.Populate();
            this.workspaceController.Click += this.WorkspaceController_Click;

            this.UpdateWorkspaceName();
            this.UpdateWorkspaceState();
        }

        /// <summary>
        /// Opens the workspace manager centred under the button, with a snapshot of every
        /// workspace's id, name and active flag.
        /// </summary>
        private void WorkspaceController_Click(object sender, EventArgs e)
        {
            Rectangle bounds = this.workspaceController.Bounds;
            List<WorkspaceManagerItem> workspaces = new List<WorkspaceManagerItem>();
            foreach (Workspace w in Application.Instance.Workspaces)
            {
                workspaces.Add(new WorkspaceManagerItem(w.Id, w.Name, w.IsActive));
            }

            // Position is the horizontal centre of the button, 4 pixels above its bottom; for
            // example, X 100, Width 40, Bottom 52 gives (120, 48).
            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin("WorkspaceManagerPlugin",
                new PluginParameters()
                    .Add("POSITION", new Point(bounds.X + bounds.Width / 2, bounds.Bottom - 4))
                    .Add("PARAMETERS_LIST", workspaces)
                    .Add("TITLE", "Workspaces")
                    .Add("LockedActiveWorkspace", Application.Instance.ActiveWorkspace.Locked)
                    .Add("AllowNewWorkspace", Application.Instance.Workspaces.Length < MAX_WORKSPACES)
            ));
        }

        /// <summary>
        /// Converts the current UTC time to the selected time zone and formats it with the "T"
        /// long-time pattern in the TimeUtils culture; this runs on every timer tick.
        /// </summary>
        private void UpdateTime()
        {
            this.Window.Browser.UpdateHtml("current-time", HtmlAction.InnerHtml,
                Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone(Core.Instance.TimeUtils.DateTimeUtcNow).ToString("T", Core.Instance.TimeUtils.CultureInfo));
        }

        /// <summary>
        /// Writes the name to the page and records it in activeWorkspaceName, which stops
        /// OnAsyncTimer from calling this again until the name changes.
        /// </summary>
        private void UpdateWorkspaceName()
        {
            if (Application.Instance.ActiveWorkspace == null)
                return;

            this.activeWorkspaceName = Application.Instance.ActiveWorkspace.Name;
            this.Window.Browser.UpdateHtml("workspaces:fullname:text", HtmlAction.InnerHtml, Application.Instance.ActiveWorkspace.Name);
            // Runs the page's checkBorders script, since a new name can change the toolbar layout.
            this.Window.Browser.UpdateHtml("", HtmlAction.RunJS, "checkBorders()");
        }

        #endregion Workspace managment

        #region Timezones

        /// <summary>
        /// Opens the favorite time zones popup under the clock; if the element bounds cannot be
        /// read, it falls back to an empty rectangle and places the popup at (-105, 3).
        /// </summary>
        private void OnChangeTimeZoneClick(string elementId, object args = null)
        {
            Rectangle tzBlockBounds = Rectangle.Empty;

            try
            {
                // Blocks on the asynchronous bounds query by reading Result; a failure is logged
                // and the empty rectangle is kept.
                var result = this.Window.Browser.GetHtmlValue(ID_PLATFORM_TIME, HtmlGetValueAction.Bounds).Result;

                if (result is Rectangle)
                {
                    Rectangle rectangle = ((Rectangle)result);
                    tzBlockBounds = rectangle;
                }
            }
            catch (Exception exception)
            {
                Core.Instance.Loggers.Log(exception);
            }

            // X is 105 left of the clock's centre and Y is 3 below its bottom; for example, X 500,
            // Width 80, Bottom 40 gives (435, 43).
            PluginParameters args2 = new PluginParameters()
                .Add("POSITION", new Point(tzBlockBounds.X + tzBlockBounds.Width / 2 - 105, tzBlockBounds.Bottom + 3))
                .Add("PARAMETER", Application.Instance.FavoriteTimeZones)
                .Add("UPDATE_ACTION", new Action(this.OnTimeZoneChanged))
                .Add("CALLBACK", new Action(this.CallGeneralSettings));
            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin("TimeZoneFavoritePlugin", parameters: args2));
        }

        /// <summary>
        /// Applies the settings update first, then shows the selected time zone's short name in the
        /// toolbar.
        /// </summary>
        private void OnTimeZoneChanged()
        {
            Application.Instance.OnUpdateSettings();
            this.Window.Browser.UpdateHtml(ID_SELECTED_TIME_ZONE, HtmlAction.InnerHtml, Core.Instance.TimeUtils.SelectedTimeZone.ShortName);
        }

        /// <summary>
        /// Same settings screen as the general settings button, with PARAMETER set to open the time
        /// zone section and a localized title.
        /// </summary>
        private void CallGeneralSettings()
        {
            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin("SettingsScreenPlugin",
                parameters: new PluginParameters("ICUSTOMIZABLE", Application.Instance.SettingsManager)
                    .Add("TITLE", loc._("General settings")).Add("PARAMETER", loc._("Time zone settings")), marker: "General settings"));
        }
        #endregion Timezones

        /// <summary>
        /// The page takes visibility as the strings "true" and "false".
        /// </summary>
        private void UpdateElementVisibility(string elementId, bool value)
        {
            if (value)
                this.Window.Browser.UpdateHtml(elementId, HtmlAction.Visible, "true");
            else
                this.Window.Browser.UpdateHtml(elementId, HtmlAction.Visible, "false");
        }

        /// <summary>
        /// Each visibility property stores its flag and pushes it to the matching element, so the
        /// View menu and the page stay in step.
        /// </summary>
        private bool IsGeneralSettingsButtonVisible
        {
            get => this.isGeneralSettingsButtonVisible;
            set
            {
                this.isGeneralSettingsButtonVisible = value;
                this.UpdateElementVisibility(ID_GENERAL_SETTINGS, value);
            }
        }

        private bool IsTimeZoneButtonVisible
        {
            get => this.isTimeZoneButtonVisible;
            set
            {
                this.isTimeZoneButtonVisible = value;
                this.UpdateElementVisibility(ID_PLATFORM_TIME, value);
            }
        }

        /// <summary>
        /// Keeps the user's choice in the flag, but the button is shown only while there is at
        /// least one help link.
        /// </summary>
        private bool IsHelpCenterButtonVisible
        {
            get => this.isHelpCenterButtonVisible;
            set
            {
                this.isHelpCenterButtonVisible = value;
                // A null or empty HelpLinks array hides the button even when the stored flag is
                // true.
                if (value && Application.Instance.BrandingInformation.HelpLinks is { Length: > 0 })
                    this.UpdateElementVisibility(ID_HELP_CENTER, value);
                else
                    this.UpdateElementVisibility(ID_HELP_CENTER, false);
            }
        }

        private bool IsFavoritePluginButtonsVisible
        {
            get => this.isFavoritePluginButtonsVisible;
            set
            {
                this.isFavoritePluginButtonsVisible = value;
                UpdateElementVisibility(ID_FAVORITES_PLAGINS, value);
            }
        }

        /// <summary>
        /// Toggles both the ticker tape controller and its midBlock container, so the tape and the
        /// space it takes change together.
        /// </summary>
        private bool IsTickerTapeControllerVisible
        {
            get => this.isTickerTapeControllerVisible;
            set
            {
                this.isTickerTapeControllerVisible = value;
                tickerTapeViewController.Visible = value;
                UpdateElementVisibility(ID_TICKER_TAPE_CONTAINER, value);
            }
        }

        /// <summary>
        /// Icon controllers currently in the favorites strip; PopulatePlugins owns them and
        /// disposes them on each rebuild.
        /// </summary>
        private IList<PluginIconSmallViewController> FavoritePluginControllers { get; set; }

        #region ZalvimexAlerts

        private void InitializeZalvimexAlerts()
        {
        }

        /// <summary>
        /// Open settings screen with opened Zalvimex alerts settings
        /// </summary>
        private void ZalvimexAlertsController_Click(object sender, EventArgs e)
        {
            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin("SettingsScreenPlugin",
                new PluginParameters("ICUSTOMIZABLE", Application.Instance.SettingsManager)
                    .Add("TITLE", "General settings")
                    .Add("PARAMETER", "P/L alerts"), marker: "General settings"));
        }

        #endregion ZalvimexAlerts

        #region LockTrading

        /// <summary>
        /// Creates the lock-trading button, subscribes its click and draws its current state right
        /// away.
        /// </summary>
        private void InitializeLockTrading()
        {
            this.lockTradingController = new ButtonViewController(this.Window.Browser, "lock_trading");
            this.lockTradingController.Initialize();
            this.lockTradingController.Populate();
            this.lockTradingController.Click += this.LockTradingController_Click;
            this.UpdateLockTradingState();
        }

        /// <summary>
        /// Sends the toggle command and changes nothing locally; the icon is redrawn when
        /// OnTradingStatusChanged fires.
        /// </summary>
        private void LockTradingController_Click(object sender, EventArgs e)
        {
            Application.Instance.SendCommand(new ApplicationCommandToggleTradingStatus());
        }

        /// <summary>
        /// Normal status shows "Lock trading" and no "close" class; any other status shows "Unlock
        /// trading" and adds "close".
        /// </summary>
        private void UpdateLockTradingState()
        {
            var newStatus = Core.Instance.TradingStatus;
            this.lockTradingController.Tooltip = newStatus == TradingStatus.Normal ? loc._("Lock trading") : loc._("Unlock trading");
            this.Window.Browser.UpdateHtml("lock_trading:button", newStatus == TradingStatus.Normal ? HtmlAction.RemoveCssClass : HtmlAction.AddCssClass, "close");
        }
        #endregion LockTrading

        /// <summary>
        /// Adds or removes the "locked" class on both workspace icons, then caches the lock state
        /// used by OnAsyncTimer.
        /// </summary>
        private void UpdateWorkspaceState()
        {
            if (Application.Instance.ActiveWorkspace == null)
                return;

            this.Window.Browser.UpdateHtml("workspaces:icon", Application.Instance.ActiveWorkspace.Locked ? HtmlAction.AddCssClass : HtmlAction.RemoveCssClass, "locked");
            this.Window.Browser.UpdateHtml("workspaces:fullname:icon", Application.Instance.ActiveWorkspace.Locked ? HtmlAction.AddCssClass : HtmlAction.RemoveCssClass, "locked");
            this.isActiveWorkspaceLocked = Application.Instance.ActiveWorkspace.Locked;
        }

        /// <summary>
        /// Keeps the lock button in step with trading status changes made anywhere in the
        /// application.
        /// </summary>
        private void Instance_OnTradingStatusChanged(TradingStatus obj)
        {
            this.UpdateLockTradingState();
        }

        #region ContextMenu

        /// <summary>
        /// Returns the first free WorkspaceN name by retesting the current number once per existing
        /// workspace; for example, with Workspace1 and Workspace2 the passes move num from 1 to 2
        /// to 3, giving Workspace3.
        /// </summary>
        private string GetDefaultWorkspaceName()
        {
            int num = 1;

            foreach (Workspace workspace in Application.Instance.Workspaces)
            {
                // The loop runs once per workspace and num rises only past names that exist, so
                // after the last pass the returned name is never already taken.
                if (Application.Instance.Workspaces.Any((Workspace w) => w.Name == $"Workspace{num}"))
                {
                    num++;
                }
            }

            return $"Workspace{num}";
        }

        #endregion ContextMenu
    }
}
