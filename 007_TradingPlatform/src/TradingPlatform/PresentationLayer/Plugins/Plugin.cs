/*
 * Hosts one plugin window. The abstract Plugin ties a native window, drawn either as an HTML view
 * or by a WindowCaptionRenderer caption, to a symbol, an account, settings, services and a header
 * menu. Window must be assigned first, because its setter hooks the close, move, focus and drag
 * events. Initialize then wires the caption buttons and starts the connection observer, and
 * Populate resolves the symbol and account. Settings round-trip through SettingItem lists, and
 * each registered service adds its own group. Closes pass through Close, so a user close can be
 * confirmed or refused while the plugin is locked.
 */
namespace TradingPlatform.PresentationLayer.Plugins
{
    using System;
    using System.Collections.Generic;
    using System.Drawing;
    using System.IO;
    using System.Linq;
    using System.Net;
    using System.Reflection;
    using System.Text;
    using System.Threading;
    using System.Threading.Tasks;

    using CommandLine;

    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Serialization;
    using TradingPlatform.BusinessLayer.Utils;
    using TradingPlatform.PresentationLayer.Exporting;
    using TradingPlatform.PresentationLayer.Plugins.Abstractions.ContextMenu;
    using TradingPlatform.PresentationLayer.Plugins.Hotkeys;
    using TradingPlatform.PresentationLayer.Plugins.Plugins;
    using TradingPlatform.PresentationLayer.Plugins.Services;
    using TradingPlatform.PresentationLayer.Plugins.Services.Linking;
    using TradingPlatform.PresentationLayer.Renderers.Toolbar;

    /// <summary>
    /// Represents base plugin class. Common parent for all concrete plugin-classes.
    /// </summary>
    public abstract partial class Plugin : IPlugin, IDisposable, ILocalizable, IPluginEvents, ISharedProperties, IThemeChanged, IConnectionStateDependent, ICustomizable, IAbleToRollover, ICustomizableVisualGroups, ICurrentSymbol, ICurrentAccount, IHotkeyListener, IEquatable<Plugin>
    {
        #region Constants
        public const string ID_WINDOW_TITLE = "window_title";
        public const string ID_WINDOW_TITLE_TEXT = "window_title_text";
        public const string ID_WINDOW_TITLE_SIMULATED_LABEL = "simulatedLabel";
        public const string ID_WINDOW_TITLE_MAPPED_LABEL = "mappedLabel";
        public const string ID_BUTTON_MINIMIZE = "window_minimize";
        public const string ID_BUTTON_MAXIMIZE = "window_fullScreen";
        public const string ID_BUTTON_CLOSE = "window_close";
        public const string ID_LINKER_BUTTON = "linker";
        public const string ID_PANEL = "panel";
        /// <summary>
        /// Public names of built-in plugins and screens, for callers that open or identify them by
        /// name.
        /// </summary>
        public const string CONTEXT_MENU = "ContextMenuPlugin";
        public const string NOTIFICATION = "NotificationPlugin";
        public const string CONNECTION_SCREEN = "ConnectionScreenPlugin";
        public const string CONFIRMATION = "ConfirmationPopupPlugin";
        public const string NOTIFICATION_CENTER = "NotificationCenterPlugin";
        public const string DEAL_TICKET_DETAILS = "DealTicketDetailInfoPlugin";
        public const string SYMBOLS_LOOKUP = "SymbolsLookupPlugin";
        public const string OPTION_SYMBOLS_LOOKUP = "OptionSymbolsLookupPlugin";
        public const string FUTURES_SYMBOLS_LOOKUP = "FuturesSymbolsLookupPlugin";
        public const string INDICATORS_LOOKUP = "IndicatorScreenPlugin";
        public const string SCERRENR_OPERAND_LOOKUP = "ScreenerOperandLookupScreenPlugin";
        public const string STRATEGIES_LOOKUP = "StrategiesLookupPlugin";
        public const string ACCOUNTS_LOOKUP = "AccountsLookupPlugin";
        public const string SIDEBAR = "SideBarPlugin";
        public const string DATETIME_PICKER = "DatePickerPopupPlugin";
        public const string SETTINGS_SCREEN = "SettingsScreenPlugin";
        public const string COMBOBOX_POPUP = "ComboBoxPopupPlugin";
        public const string SINGLE_ORDER_ENTRY = "SingleOrderEntryPanel";
        public const string CHART = "ChartPanel";
        public const string LADDER_VIEW = "LadderViewPanel";
        public const string EMBEDDED_ORDER_ENTRY = "EmbeddedOrderEntry";
        public const string MODIFY_ORDER = "ModifyOrderScreen";
        public const string MODIFY_POSITION = "ModifyPositionScreen";
        public const string MARKET_DEPTH = "MarketDepthPanel";
        public const string TIMES_SALES = "TimeAndSalesPanel";
        public const string TIMES_SALES_EMBEDDED = "TimeAndSalesEmbeddedPanel";
        public const string SCALPER_TIMES_SALES_EMBEDDED = "ScalperTimeAndSalesEmbeddedPanel";
        public const string FX_CELL = "FxCellPanel";
        public const string BINDER = "BinderPlugin";
        public const string CLOSE_POSITION = "ClosePositionScreen";
        public const string MESSAGE_BOX = "MessageBoxScreenPlugin";
        public const string ALERTSSCREEN_PLUGIN = "AlertsScreenPlugin";
        public const string ALERTSLOG_PLUGIN = "AlertsLogPanel";
        public const string BROWSER_PANEL = "BrowserPanel";
        public const string TECHNICAL_BROWSER_PANEL = "TechnicalBrowserPanel";
        public const string DOM_SURFACE = "DomSurfacePanel";
        public const string TPO_CHART = "TPOChartPanel";
        public const string SYMBOL_INFO = "SymbolDetailsPanel";
        public const string RISK_MANAGEMENT = "RiskManagementPanel";
        public const string BIND_PANEL = "BindPanel";
        public const string GROUP_PANEL = "GroupPanel";
        public const string RENAME_PLUGIN = "RenamePlugin";
        public const string RENAME_TEMPLATE_PLUGIN = "RenameTemplatePlugin";
        public const string SAVE_PANEL_AS_DEFAULT_PLUGIN = "SavePanelAsDefaultPlugin";
        public const string TABLE_FILTER_MENU = "FilterPopupPlugin";
        public const string PLUGINHOVER_PLUGIN = "PluginHoverPlugin";
        public const string EXPORT_PLUGIN = "ExportScreenPlugin";
        public const string CONSOLE_PLUGIN = "ConsolePlugin";
        public const string ACCOUNT_OPERATIONS_PANEL = "AccountOperationsPanel";
        public const string COLOR_PICKER = "ColorPickerPlugin";
        public const string CONNECTION_SELECTOR = "ConnectionsSelectorPlugin";
        public const string DATE_RANGE_PICKER_PLUGIN = "DateRangePickerPlugin";
        public const string ORDERS_PANEL = "OrdersPanel";
        public const string POSITIONS_PANEL = "PositionsPanel";
        public const string TRADES_PANEL = "TradesPanel";
        public const string ADD_OVERLAY_SCREEN = "AddOverlayScreen";
        public const string SINGLE_BRACKET_POPUP = "SingleBracketPopup";
        public const string CHART_FUTURES_ROLLOVER_SCREEN = "ChartFuturesRolloverScreen";
        public const string LINK_TYPES_MANAGER_SCREEN = "LinkTypesManagerScreen";
        public const string TRADING_SIGNAL_DETAILS_SCREEN = "TradingSignalDetailsScreen";
        public const string THEMES_MANAGER_SCREEN = "ThemesManagerScreen";
        public const string PRIORITY_PLUGINH = "PriorityPlugin";
        public const string ALERTS_MANAGER_SCREEN = "AlertsManagerScreen";
        public const string SIMPLE_ALERT_SCREEN = "SimpleAlertScreen";
        public const string ADVANCED_ALERT_SCREEN = "AdvancedAlertScreen";
        public const string ASSIGNMENT_SCREEN = "AssignmentScreen";
        /// <summary>
        /// Panel chrome sizes in pixels. CalculateWorkingArea subtracts the header, footer and
        /// border from the window bounds, and DuplicatePanel offsets a copy by the header height.
        /// OnLayoutUpdated and NonClientMargin repeat the border (3) and header (20) values as
        /// literals, so changing a constant here does not change them.
        /// </summary>
        public const int PANEL_FOOTER_HEIGHT = 25;
        public const int PANEL_BORDER_WIDTH = 3;
        public const int PANEL_HEADER_HEIGHT = 20;
        public const int PANEL_TOOLBAR_HEIGHT = 30;
        public const int MARGIN_FOR_SHADOW = 8;
        public const string SETTING_GROUP_VIEW = "View";
        private const string f_fullScreenKey = "fullScreen";
        private const string f_windowViewKey = "windowView";
        /// <summary>
        /// Sort index of the alerts visual group built in PluginAlertsSettings; Initialize also
        /// casts it to the priority of the connection state observer.
        /// </summary>
        private const int AlertsVisualGroupSortIndex = 10;
        #endregion

        /// <summary>
        /// Lifecycle stage. Write it only through the PluginState property, so that StateChanged
        /// and the focus refresh follow every change.
        /// </summary>
        private PluginState m_pluginState;
        private ConnectionStateObserver m_connectionStateObserver;
        /// <summary>
        /// Serialises OnConnectionStateChanged, so Populate and Localize from concurrent connection
        /// events run one at a time.
        /// </summary>
        private readonly object r_connectionStateLocker;
        /// <summary>
        /// The show-toolbar check item. Initialize creates it and ShowContextMenu reuses it each
        /// time a menu opens, so ShowContextMenu must not run before Initialize.
        /// </summary>
        private NativeMenuItem m_toolBarMenuItem;
        private string m_customTitle;
        private bool m_childMode;
        private bool m_fullScreenMode;
        private bool m_footerVisible;
        private INativeWindow m_window;
        /// <summary>
        /// Custom title text seen on the previous timer tick. OnAsyncTimer compares against it so
        /// the title is rebuilt only when the text changes.
        /// </summary>
        private string m_lastCustomTitleText;
        private bool m_locked;
        private NativeContextMenu m_headerContextMenu;
        /// <summary>
        /// Header menu items rebuilt by InitializeHeaderContextMenuItems on each read of
        /// HeaderContextMenuItems; the protected item fields below point into the latest list.
        /// </summary>
        protected List<NativeMenuItem> headerContextMenuItems;
        protected NativeMenuItem CreatePanelItem;
        protected NativeMenuItem DuplicatePanelItem;
        protected NativeMenuItem TopMostItem;
        protected NativeMenuItem MakeScreenshotItem;
        protected NativeMenuItem SaveTemplateItem;
        protected NativeMenuItem ApplyTemplateItem;
        protected NativeMenuItem LayoutItem;
        protected NativeMenuItem CreateBindMenuItem;
        private NativeMenuItem m_exportDataItem;
        /// <summary>
        /// Alert definitions shown by PluginAlertsSettings; assign through TableAlertsData so each
        /// alert gets its CommandSender.
        /// </summary>
        private List<AlertData> m_tableAlertsData;
        public bool isSimulated;
        protected bool IsClosedAlready;
        /// <summary>
        /// Services added by RegisterService, in registration order. The list stays null until the
        /// first registration, so every use checks for null.
        /// </summary>
        private List<IPluginService> m_services;

        private bool m_showToolBar = true;
        /// <summary>
        /// Filter for data objects; the default accepts every object.
        /// </summary>
        public PluginDataObjectFilterHandler DataObjectFilter = obj => true;
        private bool m_controlBoxVisible = true;
        private bool m_headerVisible = true;
        private bool m_borderVisible = true;
        /// <summary>
        /// Number of counted OnAsyncTimer ticks before one browser redraw. Ticks count only while
        /// the plugin is Populated and its window is visible or it is in child mode. The counter is
        /// never reset, so the redraw happens once, on the tenth counted tick.
        /// </summary>
        private int m_redrawCountdown = 10;
        protected bool AllowCustomTitle = true;
        public string SimulationText = string.Empty;

        /// <summary>
        /// Gives each instance a fresh GUID, formatted with IdFormat, as its ID; equality and
        /// hashing use this ID. The state is set to Constructor through the property, so
        /// StateChanged is already raised here, although no handler can be attached yet.
        /// </summary>
        protected Plugin()
        {
            this.EventHandlersCache = new Dictionary<string, List<PluginEventHandler>>();
            this.PluginState = PluginState.Constructor;
            this.ID = Guid.NewGuid().ToString(PluginSettingsPredefinedKeys.IdFormat);
            r_connectionStateLocker = new object();
        }

        protected virtual bool AlertsAllowed { get; set; }

        public bool SkipLinkingOut { get; set; }

        /// <summary>
        /// Every assignment raises StateChanged with the previous and current state and then calls
        /// OnPluginStateChanged, even when the value is unchanged.
        /// </summary>
        public PluginState PluginState
        {
            get => m_pluginState;
            set
            {
                PluginState previousState = m_pluginState;
                m_pluginState = value;
                this.StateChanged?.InvokeSafely(this, new PluginEventArgs { PreviousState = previousState, CurrentState = m_pluginState });
                this.OnPluginStateChanged();
            }
        }

        public event EventHandler<PluginEventArgs> StateChanged;

        /// <summary>
        /// Refreshes the focus highlight once the plugin is Populated or later. Any exception is
        /// swallowed because this runs inside every state change.
        /// </summary>
        protected virtual void OnPluginStateChanged()
        {
            try
            {
                if (this.PluginState >= PluginState.Populated)
                    this.UpdateFocusState();
            }
            catch
            {
            }
        }

        public bool AllowDataExport { get; set; }

        /// <summary>
        /// Saving templates is allowed only for Panel plugins; PluginInfo must be set.
        /// </summary>
        public virtual bool AllowSaveTemplates => this.PluginInfo.WindowParameters.PluginType == PluginType.Panel;

        protected virtual ToolBarRenderer TopToolBar { get; }

        /// <summary>
        /// Returns early when the value is unchanged. Otherwise it shows or hides the top toolbar,
        /// if there is one, and recomputes the layout through Window.Invoke, so Window must be set.
        /// </summary>
        protected bool ShowToolBar
        {
            get => m_showToolBar;
            set
            {
                if (m_showToolBar == value)
                    return;

                m_showToolBar = value;
                if (this.TopToolBar != null)
                    this.TopToolBar.Visible = m_showToolBar;

                this.Window.Invoke(() => this.OnLayoutUpdated());
            }
        }

        /// <summary>
        /// The menu is rebuilt on every read, so FullScreenMode, AlertsAllowed and the services are
        /// checked again each time the header menu opens.
        /// </summary>
        protected virtual List<NativeMenuItem> HeaderContextMenuItems
        {
            get
            {
                this.InitializeHeaderContextMenuItems();
                return this.headerContextMenuItems;
            }
        }

        public string Name => this.PluginInfo?.Name;

        public string ID { get; set; }

        public string Marker { get; set; }

        /// <summary>
        /// A non-empty CustomTitle wins; otherwise the PluginInfo title is used, which is null when
        /// PluginInfo is null. The setter ignores the assigned value and only re-renders the
        /// current title.
        /// </summary>
        public string Title
        {
            get
            {
                if (string.IsNullOrEmpty(this.CustomTitle))
                    return this.PluginInfo?.Title;

                return this.CustomTitle;
            }
            set
            {
                this.UpdateTitle();
            }
        }

        public string CustomTitle
        {
            get => m_customTitle;
            set
            {
                // Empty or whitespace-only input stores null, so Title falls back to the plugin's
                // own title. For example, "  " clears the custom title, while " X " is kept
                // untrimmed.
                if (string.IsNullOrEmpty(value?.Trim()))
                    m_customTitle = null;
                else
                    m_customTitle = value;

                this.UpdateTitle();
            }
        }

        public virtual Size DefaultSize => new Size(650, 248);

        public Size UnitSize { get; set; }

        public PluginInfo PluginInfo { get; set; }

        public event Action<Plugin> BeforeDispose;

        /// <summary>
        /// Must be set before Initialize, Populate and any property that touches the window. The
        /// setter copies the current title into the native text and the HTML caption, then
        /// subscribes the close, closing, move, visibility, focus, drag and window-state handlers.
        /// </summary>
        public INativeWindow Window
        {
            get => m_window;
            set
            {
                m_window = value;
                m_window.Text = this.Title;
                // The title is HTML-encoded because it is written as the inner HTML of the caption
                // element.
                m_window.Browser?.UpdateHtml(PluginHtmlElements.WindowTitleText, HtmlAction.SetInnerHtml, WebUtility.HtmlEncode(this.Title));
                this.Window.ClosedNative += this.OnWindowClose;
                this.Window.ClosingNative += this.OnWindowClosingLocked;
                this.Window.Moving += this.OnWindowMoving;
                this.Window.VisibleChangedNative += this.OnWindowVisibleChanged;
                m_window.ActivatedNative += this.OnWindowActivated;
                m_window.DeactivatedNative += this.OnWindowDeactivated;
                this.Window.OnDropNative += this.OnDragDrop;
                this.Window.OnDragOverNative += this.OnDragOverNative;
                this.Window.WindowStateChanged += this.OnWindowStateChanged;
            }
        }

        /// <summary>
        /// Keeps the maximize button in step with the window state. A caption renderer is only told
        /// whether the window is maximized. In the HTML view, Normal gets the maximize tooltip and
        /// class, and every other state, Minimized included, gets the restore tooltip and class.
        /// </summary>
        private void OnWindowStateChanged()
        {
            if (this.CaptionRenderer != null)
            {
                this.CaptionRenderer.WindowIsMaximized = m_window.WindowState == NativeWindowState.Maximized;
                return;
            }

            if (m_window.WindowState == NativeWindowState.Normal)
            {
                m_window.Browser?.UpdateHtml(PluginHtmlElements.MaximizeButton, HtmlAction.SetTooltip, loc._(loc.Provider.PluginMaximizeTooltip));
                m_window.Browser?.UpdateHtml(PluginHtmlElements.MaximizeButton, HtmlAction.AddClass, PluginHtmlElements.MaximizeClass);
                m_window.Browser?.UpdateHtml(PluginHtmlElements.MaximizeButton, HtmlAction.RemoveClass, PluginHtmlElements.RestoreClass);
                return;
            }

            m_window.Browser?.UpdateHtml(PluginHtmlElements.MaximizeButton, HtmlAction.SetTooltip, loc._(loc.Provider.PluginRestoreTooltip));
            m_window.Browser?.UpdateHtml(PluginHtmlElements.MaximizeButton, HtmlAction.RemoveClass, PluginHtmlElements.MaximizeClass);
            m_window.Browser?.UpdateHtml(PluginHtmlElements.MaximizeButton, HtmlAction.AddClass, PluginHtmlElements.RestoreClass);
        }

        /// <summary>
        /// When the window becomes visible, the layout is recomputed. When a cached window
        /// (CachingBehavior other than None) is hidden, the hovered caption button is cleared, so
        /// the window does not reappear with a stale hover highlight.
        /// </summary>
        private void OnWindowVisibleChanged(INativeWindow window)
        {
            if (this.Window == null)
                return;

            if (this.Window.IsVisibleNative)
            {
                this.OnLayoutUpdated();
                return;
            }

            if (this.PluginInfo.WindowParameters.CachingBehavior != CachingBehavior.None)
                this.SetHoveredCaptionButton(NativeWindowCaptionButtonType.None);
        }

        /// <summary>
        /// A child plugin never shows focus itself. It clears its own highlight and passes its
        /// window focus to a Plugin parent as forceFocused, so the parent shows focused when the
        /// child's window is focused. A top-level plugin is focused when its own window is focused
        /// or forceFocused is true; null counts as false.
        /// </summary>
        private void UpdateFocusState(bool? forceFocused = null)
        {
            if (m_window == null)
                return;

            if (this.ChildMode)
            {
                if (this.CaptionRenderer != null)
                    this.CaptionRenderer.Focused = false;

                m_window.Browser?.UpdateHtml(PluginHtmlElements.PanelElement, HtmlAction.RemoveClass, PluginHtmlElements.FocusedClass);
                if (this.ParentPlugin is Plugin parentPlugin)
                    parentPlugin.UpdateFocusState(m_window.FocusedNative);
            }
            else
            {
                if (this.CaptionRenderer != null)
                {
                    this.CaptionRenderer.Focused = m_window.FocusedNative || forceFocused.GetValueOrDefault();
                    return;
                }

                if (m_window.FocusedNative || forceFocused.GetValueOrDefault())
                {
                    m_window.Browser?.UpdateHtml(PluginHtmlElements.PanelElement, HtmlAction.AddClass, PluginHtmlElements.FocusedClass);
                    return;
                }

                m_window.Browser?.UpdateHtml(PluginHtmlElements.PanelElement, HtmlAction.RemoveClass, PluginHtmlElements.FocusedClass);
            }
        }

        /// <summary>
        /// While locked, window moves are cancelled and the locked notification is shown.
        /// </summary>
        private void OnWindowMoving(NativeCancelEventArgs args)
        {
            if (this.Locked)
            {
                this.ShowLockedNotification();
                args.Cancel = true;
            }
        }

        /// <summary>
        /// Needs PluginInfo, and also Window when the plugin shows in the taskbar. Such a window
        /// leaves the taskbar while in child mode and returns when it leaves child mode.
        /// OnChildModeChanged runs after the field is stored.
        /// </summary>
        public bool ChildMode
        {
            get => m_childMode;
            set
            {
                m_childMode = value;
                if (this.PluginInfo.WindowParameters.ShowInTaskbar)
                    m_window.ShowInTaskbarNative = !m_childMode;

                this.OnChildModeChanged();
            }
        }

        /// <summary>
        /// The field is stored first because the steps after it read it: caption buttons hide or
        /// show, the title gains or drops the full-screen suffix, and then OnFullScreenModeChanged
        /// is raised.
        /// </summary>
        public virtual bool FullScreenMode
        {
            get => m_fullScreenMode;
            set
            {
                m_fullScreenMode = value;
                this.UpdateCaptionButtons();
                this.UpdateTitle();
                this.OnFullScreenModeChanged?.Invoke(this);
            }
        }

        public event Action<IPlugin> OnFullScreenModeChanged;

        public IPlugin ParentPlugin { get; set; }

        protected virtual void OnChildModeChanged()
        {
        }

        public bool ControlBoxVisible
        {
            get => m_controlBoxVisible;
            set
            {
                m_controlBoxVisible = value;
                this.UpdateCaptionButtons();
            }
        }

        /// <summary>
        /// Close, maximize and minimize need the plugin unlocked, ControlBoxVisible set and full
        /// screen off. With a caption renderer, maximize also needs AllowMaximizeButton and
        /// minimize needs ShowInTaskbar. For example, unlocked with AllowMaximizeButton false and
        /// ShowInTaskbar true shows close and minimize only. The full-screen button follows
        /// AllowFullScreenButton alone. The HTML view shows or hides all three buttons together.
        /// </summary>
        private void UpdateCaptionButtons()
        {
            bool buttonsVisible = !this.Locked && this.ControlBoxVisible && !this.FullScreenMode;
            if (this.CaptionRenderer != null)
            {
                this.CaptionRenderer.CloseButtonVisible = buttonsVisible;
                this.CaptionRenderer.MaximizeButtonVisible = buttonsVisible && this.PluginInfo.WindowParameters.AllowMaximizeButton;
                this.CaptionRenderer.MinimizeButtonVisible = buttonsVisible && this.PluginInfo.WindowParameters.ShowInTaskbar;
                this.CaptionRenderer.FullscreenButtonVisible = this.PluginInfo.WindowParameters.AllowFullScreenButton;
                return;
            }

            if (buttonsVisible)
            {
                this.Window?.Browser?.UpdateHtml(PluginHtmlElements.MinimizeButton, HtmlAction.SetVisible, PluginHtmlElements.VisibleValue);
                this.Window?.Browser?.UpdateHtml(PluginHtmlElements.MaximizeButton, HtmlAction.SetVisible, PluginHtmlElements.VisibleValue);
                this.Window?.Browser?.UpdateHtml(PluginHtmlElements.CloseButton, HtmlAction.SetVisible, PluginHtmlElements.VisibleValue);
                return;
            }

            this.Window?.Browser?.UpdateHtml(PluginHtmlElements.MinimizeButton, HtmlAction.SetVisible, PluginHtmlElements.HiddenValue);
            this.Window?.Browser?.UpdateHtml(PluginHtmlElements.MaximizeButton, HtmlAction.SetVisible, PluginHtmlElements.HiddenValue);
            this.Window?.Browser?.UpdateHtml(PluginHtmlElements.CloseButton, HtmlAction.SetVisible, PluginHtmlElements.HiddenValue);
        }

        /// <summary>
        /// Toggles the caption renderer and the hidden-header class on the panel. It then
        /// recomputes the layout directly, unlike FooterVisible and BorderVisible, which go through
        /// Window.Invoke; Window must be set.
        /// </summary>
        public virtual bool HeaderVisible
        {
            get => m_headerVisible;
            set
            {
                m_headerVisible = value;
                if (m_headerVisible)
                {
                    if (this.CaptionRenderer != null)
                        this.CaptionRenderer.Visible = true;

                    this.Window.Browser?.UpdateHtml(PluginHtmlElements.PanelElement, HtmlAction.RemoveClass, PluginHtmlElements.HiddenHeaderClass);
                }
                else
                {
                    if (this.CaptionRenderer != null)
                        this.CaptionRenderer.Visible = false;

                    this.Window.Browser?.UpdateHtml(PluginHtmlElements.PanelElement, HtmlAction.AddClass, PluginHtmlElements.HiddenHeaderClass);
                }

                this.OnLayoutUpdated();
            }
        }

        public bool FooterVisible
        {
            get => m_footerVisible;
            set
            {
                m_footerVisible = value;
                this.Window.Invoke(() => this.OnLayoutUpdated());
            }
        }

        public bool BorderVisible
        {
            get => m_borderVisible;
            set
            {
                m_borderVisible = value;
                this.Window.Invoke(() => this.OnLayoutUpdated());
            }
        }

        /// <summary>
        /// Only user-initiated closes are refused while locked. Closes with other contexts, such as
        /// the Unknown close from Dispose or Close, go ahead.
        /// </summary>
        private void OnWindowClosingLocked(NativeCancelEventArgs args)
        {
            if (this.Locked && args.Context == PluginClosingContext.User)
            {
                this.ShowLockedNotification();
                args.Cancel = true;
            }
        }

        /// <summary>
        /// Shows the locked title and message through the application notifications, centred on the
        /// screen.
        /// </summary>
        private void ShowLockedNotification()
        {
            Application.Instance.Notifications.ShowNotification(loc.Provider.PluginLockedNotificationTitle, loc.Provider.PluginLockedNotificationMessage, loc.Provider.PluginLockedNotificationMessage, NativeWindowDefaultPositionType.CenterScreen, null);
        }

        /// <summary>
        /// Called periodically. A custom title with the OnTimer update type is polled, and the
        /// title is rebuilt only when its text differs from the previous tick. The one-shot redraw
        /// countdown then advances (see m_redrawCountdown), and the redraw is queued on the
        /// window's dispatcher.
        /// </summary>
        public virtual void OnAsyncTimer()
        {
            if (this.CustomPluginTitle != null && this.CustomPluginTitle.UpdateType == ICustomPluginTitleUpdateType.OnTimer)
            {
                string text = this.CustomPluginTitle.Text;
                if (text != m_lastCustomTitleText)
                {
                    this.UpdateTitle();
                    m_lastCustomTitleText = text;
                }
            }

            if (m_redrawCountdown > 0 && this.PluginState == PluginState.Populated)
            {
                if (m_window.IsVisibleNative || this.ChildMode)
                {
                    m_redrawCountdown--;
                    if (m_redrawCountdown == 0)
                        ((INativeDispatcher)this.Window).InvokeAsync(this.RedrawBrowser);
                }
            }
        }

        /// <summary>
        /// Stores the flag and queues ApplyWindowLock on the window dispatcher, which is skipped
        /// when there is no window. It then updates the caption buttons and calls OnLockedChanged.
        /// While locked, moving, user closes and duplication are refused with a notification, and
        /// the bind item is hidden.
        /// </summary>
        public bool Locked
        {
            get => m_locked;
            set
            {
                m_locked = value;
                ((INativeDispatcher)this.Window)?.InvokeAsync(this.ApplyWindowLock);
                this.UpdateCaptionButtons();
                this.OnLockedChanged();
            }
        }

        protected virtual void OnLockedChanged()
        {
        }

        public virtual void UpdateSettings()
        {
        }

        /// <summary>
        /// Puts this plugin in front of the dragged items, so [symbol] becomes [this, symbol]; null
        /// data is passed on unchanged. Plugin implements ICurrentSymbol and ICurrentAccount, so
        /// the target's OnDragDrop also reads the source plugin's symbol and account, and later
        /// items override them.
        /// </summary>
        public void DoDragDrop(object[] data)
        {
            if (data != null)
            {
                object[] dataWithSource = new object[data.Length + 1];
                dataWithSource[0] = this;
                data.CopyTo(dataWithSource, 1);
                data = dataWithSource;
            }

            this.Window.DoDragDrop(data);
        }

        public PluginCreationType CreationType { get; set; }

        /// <summary>
        /// Builds a fresh list on every read. Symbol, account, child mode and top-most are hidden
        /// entries, and each ICustomizable service adds a hidden group keyed by its type name. Each
        /// source has its own try, so one failure is logged and the rest are still collected.
        /// Alerts are added only when TableAlertsData is non-null, and the toolbar switch only when
        /// a top toolbar exists.
        /// </summary>
        public virtual IList<SettingItem> Settings
        {
            get
            {
                var settings = new List<SettingItem>();
                try
                {
                    if (this.CurrentSymbol != null)
                        settings.Add(new SettingItemSymbol(PluginSettingsPredefinedKeys.Symbol, this.CurrentSymbol) { VisibilityMode = VisibilityMode.Hidden });
                }
                catch (Exception ex)
                {
                    Core.Instance.Loggers.Log(ex);
                }

                try
                {
                    if (this.CurrentAccount != null)
                        settings.Add(new SettingItemAccount(PluginSettingsPredefinedKeys.Account, this.CurrentAccount) { VisibilityMode = VisibilityMode.Hidden });
                }
                catch (Exception ex)
                {
                    Core.Instance.Loggers.Log(ex);
                }

                if (m_services != null)
                {
                    foreach (ICustomizable customizable in m_services.OfType<ICustomizable>())
                    {
                        try
                        {
                            settings.Add(new SettingItemGroup(customizable.GetType().Name, customizable.Settings) { VisibilityMode = VisibilityMode.Hidden });
                        }
                        catch (Exception ex)
                        {
                            Core.Instance.Loggers.Log(ex);
                        }
                    }
                }

                try
                {
                    settings.Add(new SettingItemBoolean(PluginSettingsPredefinedKeys.ChildMode, this.ChildMode) { VisibilityMode = VisibilityMode.Hidden });
                    // A populated child plugin that has lost its parent gets
                    // ChildModeWithoutParent recorded next to ChildMode.
                    if (this.ChildMode && this.ParentPlugin == null && this.PluginState == PluginState.Populated)
                        settings.Add(new SettingItemBoolean(PluginSettingsPredefinedKeys.ChildModeWithoutParent, true) { VisibilityMode = VisibilityMode.Hidden });
                }
                catch (Exception ex)
                {
                    Core.Instance.Loggers.Log(ex);
                }

                try
                {
                    if (this.Window != null)
                        settings.Add(new SettingItemBoolean(PluginSettingsPredefinedKeys.TopMost, this.Window.TopMostNative) { VisibilityMode = VisibilityMode.Hidden });
                }
                catch (Exception ex)
                {
                    Core.Instance.Loggers.Log(ex);
                }

                try
                {
                    // The custom title is the only entry here visible to the user; sort index -100
                    // places it before ordinary items.
                    if (this.AllowCustomTitle)
                    {
                        settings.Add(new SettingItemString(PluginSettingsPredefinedKeys.CustomTitle, this.CustomTitle)
                        {
                            Text = loc._(loc.Provider.PluginCustomTitleText),
                            SortIndex = -100
                        });
                    }
                }
                catch (Exception ex)
                {
                    Core.Instance.Loggers.Log(ex);
                }

                if (this.TableAlertsData != null)
                    settings.Add(new SettingItemGroup(PluginSettingsPredefinedKeys.AlertsSettings, new PluginAlertsSettings(this).Settings) { VisibilityMode = VisibilityMode.Hidden });

                if (this.TopToolBar != null)
                    settings.Add(new SettingItemBoolean(PluginSettingsPredefinedKeys.ShowToolBar, this.ShowToolBar, 30) { Text = loc._(loc.Provider.PluginShowToolbar) });

                return settings;
            }
            // Only keys that are present are applied; missing keys leave current values alone. The
            // symbol is applied before the account and before ChildMode, which reaches the window.
            // A Symbol entry whose value is null or not a Symbol sets CurrentSymbol to null, while
            // a null account value is ignored.
            set
            {
                var settingsHolder = new SettingsHolder(value);

                if (settingsHolder.TryGetValue(PluginSettingsPredefinedKeys.Symbol, out SettingItem item))
                    this.CurrentSymbol = item.Value as Symbol;

                if (settingsHolder.TryGetValue(PluginSettingsPredefinedKeys.Account, out item) && item.Value != null)
                    this.CurrentAccount = item.Value as Account;

                // Applied only when a LinkingPluginService is registered. The stored name is
                // matched against five predefined names that map to AllColors[0] to AllColors[4];
                // any other name sets the selected colour to null.
                if (settingsHolder.TryGetValue(PluginSettingsPredefinedKeys.LinkingColor, out item) && this.TryGetService(out LinkingPluginService linkingService))
                {
                    string colorName = item.Value.ToString();
                    LinkingColor color;
                    if (colorName == PluginSettingsPredefinedKeys.LinkingColor1)
                        color = Application.Instance.Linking.AllColors[0];
                    else if (colorName == PluginSettingsPredefinedKeys.LinkingColor2)
                        color = Application.Instance.Linking.AllColors[1];
                    else if (colorName == PluginSettingsPredefinedKeys.LinkingColor3)
                        color = Application.Instance.Linking.AllColors[2];
                    else if (colorName == PluginSettingsPredefinedKeys.LinkingColor4)
                        color = Application.Instance.Linking.AllColors[3];
                    else if (colorName == PluginSettingsPredefinedKeys.LinkingColor5)
                        color = Application.Instance.Linking.AllColors[4];
                    else
                        color = null;

                    linkingService.SelectedColor = color;
                }

                if (settingsHolder.TryGetValue(PluginSettingsPredefinedKeys.ChildMode, out item))
                    this.ChildMode = (bool)item.Value;

                // TopMost is applied only when a window exists; without one the stored value is
                // dropped.
                if (this.Window != null && settingsHolder.TryGetValue(PluginSettingsPredefinedKeys.TopMost, out item))
                    this.Window.TopMostNative = (bool)item.Value;

                if (settingsHolder.TryGetValue(PluginSettingsPredefinedKeys.CustomTitle, out item))
                    this.CustomTitle = item?.Value?.ToString();

                // Alert settings go to a temporary PluginAlertsSettings, which merges them into
                // TableAlertsData.
                if (settingsHolder.TryGetValue(PluginSettingsPredefinedKeys.AlertsSettings, out item))
                    new PluginAlertsSettings(this).Settings = (IList<SettingItem>)item.Value;

                // Service groups are matched by service type name, the same key the getter writes.
                if (m_services != null)
                {
                    foreach (ICustomizable customizable in m_services.OfType<ICustomizable>())
                    {
                        if (settingsHolder.TryGetValue(customizable.GetType().Name, out item) && item.Value is IList<SettingItem> serviceSettings)
                            customizable.Settings = serviceSettings;
                    }
                }

                if (settingsHolder.TryGetValue(PluginSettingsPredefinedKeys.ShowToolBar, out item))
                    this.ShowToolBar = (bool)item.Value;
            }
        }

        /// <summary>
        /// Layout snapshots drop LinkingColor and ChildMode, so a restored layout carries neither
        /// key.
        /// </summary>
        public virtual IList<SettingItem> SettingsToLayout
        {
            get
            {
                var settingsHolder = new SettingsHolder(this.Settings);
                settingsHolder.Remove(PluginSettingsPredefinedKeys.LinkingColor);
                settingsHolder.Remove(PluginSettingsPredefinedKeys.ChildMode);
                return settingsHolder.Values.ToList();
            }
        }

        /// <summary>
        /// The base returns the full Settings list after passing it through a SettingsHolder;
        /// subclasses may narrow it.
        /// </summary>
        public virtual IList<SettingItem> SettingsForSymbol
        {
            get
            {
                var settingsHolder = new SettingsHolder(this.Settings);
                return settingsHolder.Values.ToList();
            }
        }

        public IList<SettingItem> SettingsToDuplicate => this.FilterSettingsForDublicate(this.Settings);

        /// <summary>
        /// Drops ChildMode, so a duplicated panel, or one given a template, keeps its own child
        /// state.
        /// </summary>
        protected virtual IList<SettingItem> FilterSettingsForDublicate(IList<SettingItem> settings)
        {
            var settingsHolder = new SettingsHolder(settings);
            settingsHolder.Remove(PluginSettingsPredefinedKeys.ChildMode);
            return settingsHolder.Values.ToList();
        }

        protected virtual IList<SettingItem> FilterSettingsBeforeApplyTemplate(IList<SettingItem> settings) => settings;

        public virtual IList<SettingItem> FilterPluginSettingsBeforeSavingIntoTemplate(IList<SettingItem> settings) => settings;

        public virtual void ProcessSettingsVisualGroups(IList<SettingItem> settings)
        {
        }

        /// <summary>
        /// Scans the dropped items on a background task; for symbol and account, the last item with
        /// a non-null value wins. The symbol is re-resolved through Core.Instance.GetSymbol, while
        /// the account is used as dropped. The CurrentSymbol and CurrentAccount setters are
        /// therefore called from a thread-pool thread.
        /// </summary>
        public virtual void OnDragDrop(NativeDragEventArgs ev)
        {
            if (ev == null || ev.Data == null)
                return;

            Task.Run(() =>
            {
                Symbol symbol = null;
                Account account = null;
                foreach (object item in ev.Data)
                {
                    if (item is ICurrentSymbol symbolHolder && symbolHolder.CurrentSymbol != null)
                        symbol = symbolHolder.CurrentSymbol;

                    if (item is ICurrentAccount accountHolder && accountHolder.CurrentAccount != null)
                        account = accountHolder.CurrentAccount;
                }

                if (symbol != null)
                    this.CurrentSymbol = Core.Instance.GetSymbol(symbol.CreateInfo());

                if (account != null)
                    this.CurrentAccount = account;
            });
        }

        /// <summary>
        /// Refuses drops whose source is this plugin. Otherwise the effect is Copy when any dropped
        /// item's type is assignable to any type in DragDropSupportedTypes, and None when none is.
        /// With the base empty list every drop is refused. Errors are logged and leave the event
        /// unhandled.
        /// </summary>
        public virtual void OnDragOverNative(NativeDragEventArgs obj)
        {
            try
            {
                if (obj.Source == this)
                {
                    obj.Effects = NativeDragDropEffects.None;
                    obj.Handled = true;
                    return;
                }

                var dataTypes = new List<Type>();
                for (int i = 0; i < obj.Data.Length; i++)
                    dataTypes.Add(obj.Data[i].GetType());

                NativeDragDropEffects effects = NativeDragDropEffects.None;
                List<Type> supportedTypes = this.DragDropSupportedTypes;
                for (int i = 0; i < dataTypes.Count; i++)
                {
                    for (int j = 0; j < supportedTypes.Count; j++)
                    {
                        if (supportedTypes[j].IsAssignableFrom(dataTypes[i]))
                        {
                            effects = NativeDragDropEffects.Copy;
                            break;
                        }
                    }
                }

                obj.Effects = effects;
                obj.Handled = true;
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex, PluginSettingsPredefinedKeys.DragOverErrorInfo);
            }
        }

        /// <summary>
        /// Returns a new empty list on each read; override it to accept dropped types.
        /// </summary>
        protected virtual List<Type> DragDropSupportedTypes => new List<Type>();

        /// <summary>
        /// Chooses the symbol and account (see GetSymbolToSelect and GetAccountToSelect) and
        /// re-resolves each through Core.Instance, so the plugin holds the core's instances. The
        /// symbol is set first because the account choice reads CurrentSymbol. Also rerun on every
        /// connection state change once the plugin is populated.
        /// </summary>
        public virtual void Populate(PluginParameters args = null)
        {
            Symbol symbol = this.GetSymbolToSelect(args);
            if (symbol != null)
            {
                symbol = Core.Instance.GetSymbol(symbol.CreateInfo());
                this.CurrentSymbol = symbol;
            }

            Account account = this.GetAccountToSelect(args);
            if (account != null)
            {
                account = Core.Instance.GetAccount(account.CreateInfo());
                try
                {
                    // An account still in Fake state whose connection is now Connected is replaced
                    // by that connection's first account. A failure here is logged and the
                    // resolved account is kept.
                    if (account != null && account.State == BusinessObjectState.Fake)
                    {
                        Connection connection = account.Connection;
                        if (connection != null && connection.State == ConnectionState.Connected)
                            account = account.Connection.BusinessObjects.Accounts.FirstOrDefault();
                    }
                }
                catch (Exception ex)
                {
                    Core.Instance.Loggers.Log(ex);
                }

                this.CurrentAccount = account;
            }
        }

        /// <summary>
        /// Order of preference: SymbolParameter in args, then the current symbol, the application's
        /// default symbol, and finally the first symbol Core knows. The result is null only when
        /// all of these are null.
        /// </summary>
        private Symbol GetSymbolToSelect(PluginParameters args = null)
        {
            Symbol symbol = args?.GetValue<Symbol>(PluginSettingsPredefinedKeys.SymbolParameter, null);
            if (symbol == null)
                symbol = this.CurrentSymbol ?? Application.Instance.Settings.GetDefaultSymbol() ?? Core.Instance.Symbols.FirstOrDefault();

            return symbol;
        }

        /// <summary>
        /// Order of preference: AccountParameter in args, then the current account, then the
        /// default account for the current symbol. With no current symbol, the result falls back to
        /// the first Core account. With one, a null account or one on another connection is
        /// replaced by CurrentSymbol.GetDefaultAccount(null); for example, a symbol on connection A
        /// with an account on B gets the symbol's default.
        /// </summary>
        protected virtual Account GetAccountToSelect(PluginParameters args = null)
        {
            Account account = args?.GetValue<Account>(PluginSettingsPredefinedKeys.AccountParameter, null);
            if (account == null)
                account = this.CurrentAccount ?? Application.Instance.Settings.GetDefaultAccount(this.CurrentSymbol);

            if (this.CurrentSymbol == null)
                return account ?? Core.Instance.Accounts.FirstOrDefault();

            if (account == null || this.CurrentSymbol.ConnectionId != account.ConnectionId)
                account = this.CurrentSymbol.GetDefaultAccount(null);

            return account;
        }

        /// <summary>
        /// Registers the resource streams with the browser before the template loads, so the page
        /// can resolve them; both steps need Window and its Browser.
        /// </summary>
        public void PreLoadHTML()
        {
            this.RegisterResources();
            this.LoadHtml();
        }

        /// <summary>
        /// Call after Window is set. Closing is routed through Close, and the action, full-screen
        /// and hover handlers and the HTML buttons are wired. A window without a browser gets a
        /// caption renderer and the caption button rules. Then the title is rendered, a connection
        /// observer for Connected, Disconnected and Fail starts, and the toolbar menu item
        /// ShowContextMenu needs is created.
        /// </summary>
        public virtual void Initialize()
        {
            this.Window.Resize += this.Window_Resize;
            m_window.ClosingNative += this.OnWindowClosing;
            m_window.OnActionButtonClick += this.ShowHeaderContextMenu;
            m_window.OnFullScreenButtonClick += this.EnterFullScreen;
            m_window.OnCaptionButtonHoveredChanged += this.OnCaptionButtonHoveredChanged;
            m_headerContextMenu = new NativeContextMenu(Array.Empty<NativeMenuItem>());

            ((IHtmlBindable)m_window.Browser)?.AddEventHandler(PluginHtmlElements.ActionButton, PluginHtmlElements.ClickEvent, new JavaScriptHandler(this.OnHeaderMenuButtonClick), true, PluginHtmlElements.HandlerContext);
            ((IHtmlBindable)this.Window.Browser)?.AddEventHandler(PluginHtmlElements.MaximizeButton, PluginHtmlElements.ClickEvent, new JavaScriptHandler(this.OnMaximizeButtonClick), true, PluginHtmlElements.HandlerContext);
            this.Window.Browser?.UpdateHtml(PluginHtmlElements.MaximizeButton, HtmlAction.SetTooltip, loc._(loc.Provider.PluginMaximizeTooltip));
            ((IHtmlBindable)this.Window.Browser)?.AddEventHandler(PluginHtmlElements.CloseButton, PluginHtmlElements.ClickEvent, new JavaScriptHandler(this.OnCloseButtonClick), true, PluginHtmlElements.HandlerContext);

            if (this.PluginInfo.WindowParameters.BrowserUsageType == BrowserUsageType.None)
            {
                this.InitializeCaptionRenderer();
                this.UpdateCaptionButtons();
            }

            this.UpdateTitle();
            m_connectionStateObserver = new ConnectionStateObserver(this, (ConnectionStateObserverPriority)AlertsVisualGroupSortIndex, new[] { ConnectionState.Connected, ConnectionState.Disconnected, ConnectionState.Fail });
            m_toolBarMenuItem = new NativeMenuItem
            {
                Text = loc.Provider.PluginShowToolbar,
                IsCheckable = true,
                Checked = this.ShowToolBar,
                Action = this.OnShowToolBarClick
            };
        }

        private void OnCaptionButtonHoveredChanged(NativeWindowCaptionButtonType buttonType)
        {
            this.SetHoveredCaptionButton(buttonType);
        }

        /// <summary>
        /// At most one caption button shows as hovered. Maximize, close and action each get the
        /// hover class only when buttonType matches them, so None clears all three; a caption
        /// renderer just receives the type.
        /// </summary>
        private void SetHoveredCaptionButton(NativeWindowCaptionButtonType buttonType)
        {
            if (this.CaptionRenderer != null)
            {
                this.CaptionRenderer.NativeWindowCaptionButtonType = buttonType;
                return;
            }

            if (this.Window?.Browser != null)
            {
                this.Window.Browser.UpdateHtml(PluginHtmlElements.MaximizeButton, buttonType == NativeWindowCaptionButtonType.Maximize ? HtmlAction.AddClass : HtmlAction.RemoveClass, PluginHtmlElements.HoverClass);
                this.Window.Browser.UpdateHtml(PluginHtmlElements.CloseButton, buttonType == NativeWindowCaptionButtonType.Close ? HtmlAction.AddClass : HtmlAction.RemoveClass, PluginHtmlElements.HoverClass);
                this.Window.Browser.UpdateHtml(PluginHtmlElements.ActionButton, buttonType == NativeWindowCaptionButtonType.Action ? HtmlAction.AddClass : HtmlAction.RemoveClass, PluginHtmlElements.HoverClass);
            }
        }

        /// <summary>
        /// Registers every embedded resource of the plugin's assembly with the browser under a
        /// virtual path, using a branding stream instead wherever a branding resource maps to the
        /// same path. Branding names are first filtered to those starting with the plugin's folder
        /// name and keyed by their combined forward-slash path. The branding part and the assembly
        /// part each log their own failure.
        /// </summary>
        private void RegisterResources()
        {
            var brandingResources = new Dictionary<string, string>();
            try
            {
                string[] resourceNames = Application.Instance.BrandingInformation.GetResourceNames();
                if (resourceNames != null)
                {
                    resourceNames = resourceNames.Where(name => name.StartsWith(this.PluginInfo.FolderName)).ToArray();
                    for (int i = 0; i < resourceNames.Length; i++)
                    {
                        string path = Path.Combine(PluginSettingsPredefinedKeys.ResourcesRootPath + FilesHelper.PluginsFolder, resourceNames[i]);
                        path = path.Replace('\\', '/');
                        brandingResources[path] = resourceNames[i];
                    }
                }
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }

            try
            {
                Assembly assembly = Assembly.GetAssembly(this.GetType());
                if (assembly == null)
                    return;

                string[] manifestNames = assembly.GetManifestResourceNames();
                for (int i = 0; i < manifestNames.Length; i++)
                {
                    // Dots in the manifest name become folders, and the last one becomes
                    // ResourceNameSeparator, so the extension stays with the file name. For
                    // example, a.b.png gives .../a/b, then the separator, then png, after
                    // backslashes turn into slashes.
                    string path = Path.Combine(PluginSettingsPredefinedKeys.ResourcesRootPath + FilesHelper.PluginsFolder, manifestNames[i].Replace('.', '\\'));
                    int lastSeparatorIndex = path.LastIndexOf('\\');
                    if (lastSeparatorIndex >= 0)
                        path = path.Substring(0, lastSeparatorIndex) + PluginSettingsPredefinedKeys.ResourceNameSeparator + path.Substring(lastSeparatorIndex + 1);

                    path = path.Replace('\\', '/');

                    Stream stream;
                    if (brandingResources.ContainsKey(path))
                        stream = Application.Instance.BrandingInformation.GetResource(brandingResources[path]);
                    else
                        stream = assembly.GetManifestResourceStream(manifestNames[i]);

                    this.Window.Browser.RegisterResource(path, stream);
                }
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
        }

        /// <summary>
        /// Looks up the embedded resource FolderName + ResourceNameSeparator + IconName. If it is
        /// missing and the default icon file exists, that file is loaded and saved into a new
        /// memory stream. Returns null when neither exists or on error; each read creates a new
        /// stream, and the caller owns it.
        /// </summary>
        public Stream IconStream
        {
            get
            {
                Assembly assembly = Assembly.GetAssembly(this.GetType());
                if (assembly == null)
                    return null;

                Stream stream = null;
                try
                {
                    string resourceName = this.PluginInfo.FolderName + PluginSettingsPredefinedKeys.ResourceNameSeparator + this.PluginInfo.IconName;
                    stream = assembly.GetManifestResourceStream(resourceName);
                    if (stream == null && File.Exists(FilesHelper.DefaultIconFile))
                    {
                        var icon = new Icon(FilesHelper.DefaultIconFile);
                        stream = new MemoryStream();
                        icon.Save(stream);
                    }
                }
                catch (Exception ex)
                {
                    Core.Instance.Loggers.Log(ex);
                }

                return stream;
            }
        }

        protected virtual void Window_Resize(Size newSize)
        {
        }

        /// <summary>
        /// Routes every native close through Close; a true result, given while a confirmation box
        /// is shown, cancels this close.
        /// </summary>
        private void OnWindowClosing(NativeCancelEventArgs args)
        {
            args.Cancel = this.Close(null, args.Context);
        }

        /// <summary>
        /// Starts from the window bounds, with newSize applied unless it is empty. For example,
        /// bounds (0,0,650,248) with header, footer and border shown give X 3, Y 20, width
        /// 650-6=644 and height 248-20-25-3=200.
        /// </summary>
        protected virtual Rectangle CalculateWorkingArea(Size newSize)
        {
            Rectangle area = m_window.Bounds;
            if (!newSize.IsEmpty)
                area.Size = newSize;

            if (this.HeaderVisible)
            {
                area.Height -= PANEL_HEADER_HEIGHT;
                area.Y += PANEL_HEADER_HEIGHT;
            }

            if (this.FooterVisible)
                area.Height -= PANEL_FOOTER_HEIGHT;

            if (this.BorderVisible)
            {
                area.X += PANEL_BORDER_WIDTH;
                area.Width -= 2 * PANEL_BORDER_WIDTH;
                area.Height -= PANEL_BORDER_WIDTH;
            }
            else
            {
                // Without a border the area moves up by the border width; with the header shown, Y
                // is 20-3=17.
                area.Y -= PANEL_BORDER_WIDTH;
            }

            return area;
        }

        /// <summary>
        /// Runs after the native window has closed. BeforeDispose handlers see the plugin still
        /// intact, and then Dispose releases it.
        /// </summary>
        protected virtual void OnWindowClose()
        {
            DelegateExtensions.InvokeSafely(this.BeforeDispose, this);
            this.Dispose();
        }

        /// <summary>
        /// Disposes the services, the connection observer, the caption renderer and then the
        /// window. The closed and closing handlers are removed before Window.Close, so this close
        /// re-enters neither OnWindowClose nor Close, and its Unknown context is not blocked by the
        /// lock. Window is null afterwards, so later calls must cope with that.
        /// </summary>
        public virtual void Dispose()
        {
            if (m_services != null)
            {
                foreach (IPluginService service in m_services)
                    service.Dispose();
            }

            m_connectionStateObserver?.Dispose();

            if (this.CaptionRenderer != null)
            {
                this.CaptionRenderer.Dispose();
                this.CaptionRenderer = null;
            }

            if (this.Window != null)
            {
                this.Window.ClosedNative -= this.OnWindowClose;
                m_window.ClosingNative -= this.OnWindowClosing;
                this.Window.Close(PluginClosingContext.Unknown);
                this.Window.Dispose();
                m_window = null;
            }
        }

        /// <summary>
        /// The base re-applies only the maximize tooltip; subclasses re-apply their own texts.
        /// </summary>
        public virtual void Localize()
        {
            this.Window.Browser?.UpdateHtml(PluginHtmlElements.MaximizeButton, HtmlAction.SetTooltip, loc._(loc.Provider.PluginMaximizeTooltip));
        }

        /// <summary>
        /// Skipped when the window has no browser or no template path. The template is read from
        /// the embedded resource FolderName + TemplateResourceSeparator + TemplateName and loaded
        /// together with the folder name. When that resource is missing, the browser gets only the
        /// path.
        /// </summary>
        protected void LoadHtml()
        {
            if (this.PluginInfo.WindowParameters.BrowserUsageType == BrowserUsageType.None)
                return;

            string templatePath = this.PluginInfo.TemplatePath;
            if (string.IsNullOrEmpty(templatePath))
                return;

            string resourceName = this.PluginInfo.FolderName + PluginSettingsPredefinedKeys.TemplateResourceSeparator + this.PluginInfo.TemplateName;
            Stream stream = Assembly.GetAssembly(this.GetType())?.GetManifestResourceStream(resourceName);
            if (stream != null)
            {
                using (var reader = new StreamReader(stream))
                    m_window.Browser.LoadHTML(templatePath, reader.ReadToEnd(), this.PluginInfo.FolderName);
            }
            else
            {
                this.Window.Browser.LoadHTML(templatePath, null, null);
            }
        }

        /// <summary>
        /// When a top toolbar exists, the show-toolbar item goes into the View submenu. A missing
        /// View item is created just before the Settings item, or at the end without one. Items are
        /// matched by text, so these texts must equal loc.Provider.PluginViewMenu and
        /// PluginSettingsMenu exactly. The menu then opens through the context menu plugin at its
        /// Position.
        /// </summary>
        protected virtual void ShowContextMenu(NativeContextMenu contextMenu)
        {
            if (contextMenu == null)
                return;

            m_toolBarMenuItem.Enabled = this.TopToolBar != null;
            m_toolBarMenuItem.Checked = this.ShowToolBar;
            if (m_toolBarMenuItem.Enabled)
            {
                NativeMenuItem viewItem = contextMenu.Items.Find(item => item.Text == loc.Provider.PluginViewMenu);
                if (viewItem != null)
                {
                    if (viewItem.Items == null)
                        viewItem.Items = new List<NativeMenuItem>();

                    viewItem.Items.Add(m_toolBarMenuItem);
                }
                else
                {
                    viewItem = new NativeMenuItem
                    {
                        Text = loc.Provider.PluginViewMenu,
                        Items = new List<NativeMenuItem> { m_toolBarMenuItem }
                    };

                    NativeMenuItem settingsItem = contextMenu.Items.FirstOrDefault(item => item.Text == loc.Provider.PluginSettingsMenu);
                    if (settingsItem != null)
                    {
                        int index = contextMenu.Items.IndexOf(settingsItem);
                        contextMenu.Items.Insert(index, viewItem);
                    }
                    else
                    {
                        contextMenu.Items.Add(viewItem);
                    }
                }
            }

            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
            {
                Name = PluginSettingsPredefinedKeys.ContextMenuPluginName,
                Parameters = new PluginParameters(PluginSettingsPredefinedKeys.ValueParameter, contextMenu).Add(PluginSettingsPredefinedKeys.PositionParameter, contextMenu.Position)
            });
        }

        /// <summary>
        /// Opens the menu as given, without adding the toolbar item; a null menu is ignored.
        /// </summary>
        protected void ShowHeaderContextMenu(NativeContextMenu contextMenu)
        {
            if (contextMenu == null)
                return;

            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
            {
                Name = PluginSettingsPredefinedKeys.ContextMenuPluginName,
                Parameters = new PluginParameters(PluginSettingsPredefinedKeys.ValueParameter, contextMenu).Add(PluginSettingsPredefinedKeys.PositionParameter, contextMenu.Position)
            });
        }

        /// <summary>
        /// Opens the filter popup plugin at the filter menu's Position; a null menu is ignored.
        /// </summary>
        protected void ShowFilterMenu(TableFilterMenu filterMenu)
        {
            if (filterMenu == null)
                return;

            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
            {
                Name = PluginSettingsPredefinedKeys.FilterMenuPluginName,
                Parameters = new PluginParameters(PluginSettingsPredefinedKeys.ValueParameter, filterMenu).Add(PluginSettingsPredefinedKeys.PositionParameter, filterMenu.Position)
            });
        }

        /// <summary>
        /// The toggle is queued on the window dispatcher.
        /// </summary>
        private void OnMaximizeButtonClick(string elementId, object args)
        {
            ((INativeDispatcher)this.Window).InvokeAsync(this.ToggleMaximize);
        }

        /// <summary>
        /// Uses the User context, so lock refusal and close confirmation both apply.
        /// </summary>
        private void OnCloseButtonClick(string elementId, object args)
        {
            this.Window.Close(PluginClosingContext.User);
        }

        /// <summary>
        /// Writes the layout settings to DefaultSettingsFileName in a folder named after the
        /// plugin, under the user default settings folder. Without withAccount, account values are
        /// nulled; without withSymbol, symbol items are removed, both inside groups as well. A size
        /// group is added only when withSize is set and main window bounds are stored.
        /// </summary>
        public void SaveCurrentSettingsAsDefault(bool withSize, bool withAccount, bool withSymbol)
        {
            IList<SettingItem> settings = this.SettingsToLayout;
            if (!withAccount)
                ClearAccounts(settings);

            if (!withSymbol)
                ClearSymbols(settings);

            if (withSize)
            {
                object mainWindowBounds = Application.Instance.Settings.GetSettingValue(PluginSettingsPredefinedKeys.MainWindowBounds);
                if (mainWindowBounds is Rectangle workingArea)
                {
                    // The main toolbar is taken as 52 pixels high. For example, stored main bounds
                    // (0,0,1920,1080) are recorded as Y 52 and height 1028; the width stays 1920.
                    int mainToolbarHeight = 52;
                    Size mainToolbarSize;
                    if (workingArea.IsEmpty)
                    {
                        mainToolbarSize = new Size(this.Window.Screen.PrimaryScreen.WorkingArea.Width, mainToolbarHeight);
                    }
                    else
                    {
                        NativeScreen screen = this.Window.Screen.AllScreens.SingleOrDefault(s => s.Bounds.Contains(workingArea.Location)) ?? this.Window.Screen.PrimaryScreen;
                        mainToolbarSize = new Size(screen.WorkingArea.Width, mainToolbarHeight);
                    }

                    workingArea.Y += mainToolbarSize.Height;
                    workingArea.Height -= mainToolbarSize.Height;

                    Rectangle restoreBounds = this.Window.RestoreBoundsNative;
                    // For a minimized window, the restore bounds are recorded as the window size.
                    Rectangle bounds = this.Window.WindowState == NativeWindowState.Minimized ? restoreBounds : this.Window.Bounds;

                    settings.Add(new SettingItemGroup(PluginSettingsPredefinedKeys.SizeGroup, new List<SettingItem>
                    {
                        new SettingItemInteger(PluginSettingsPredefinedKeys.MainWindowWidth, workingArea.Width),
                        new SettingItemInteger(PluginSettingsPredefinedKeys.MainWindowHeight, workingArea.Height),
                        new SettingItemInteger(PluginSettingsPredefinedKeys.WindowWidth, bounds.Width),
                        new SettingItemInteger(PluginSettingsPredefinedKeys.WindowHeight, bounds.Height),
                        new SettingItemInteger(PluginSettingsPredefinedKeys.RestoreWidth, restoreBounds.Width),
                        new SettingItemInteger(PluginSettingsPredefinedKeys.RestoreHeight, restoreBounds.Height)
                    }));
                }
            }

            string folder = Path.Combine(FilesHelper.PathUserDefaultPluginSettingsFolder, this.Name);
            FilesHelper.CheckFolder(folder);
            Serializer.SerializeXML(Path.Combine(folder, PluginSettingsPredefinedKeys.DefaultSettingsFileName), new List<IXElementSerialization>(settings));
        }

        /// <summary>
        /// Nulls the value of every account item, also inside groups, and keeps the items, so their
        /// keys stay. A null list is a no-op, and errors are logged, not thrown.
        /// </summary>
        public static void ClearAccounts(IList<SettingItem> settings)
        {
            try
            {
                if (settings == null)
                    return;

                foreach (SettingItem item in settings)
                {
                    if (item is SettingItemAccount accountItem)
                        accountItem.Value = null;

                    if (item is SettingItemGroup groupItem && groupItem.Value is IList<SettingItem> groupSettings)
                        ClearAccounts(groupSettings);
                }
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
        }

        /// <summary>
        /// Removes symbol items, also inside groups. Removals are collected first and done after
        /// the loop because a List cannot change while foreach is enumerating it.
        /// </summary>
        public static void ClearSymbols(IList<SettingItem> settings)
        {
            try
            {
                if (settings == null)
                    return;

                var itemsToRemove = new List<SettingItem>();
                foreach (SettingItem item in settings)
                {
                    if (item is SettingItemSymbol symbolItem)
                        itemsToRemove.Add(symbolItem);

                    if (item is SettingItemGroup groupItem && groupItem.Value is IList<SettingItem> groupSettings)
                        ClearSymbols(groupSettings);
                }

                foreach (SettingItem item in itemsToRemove)
                    settings.Remove(item);
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
        }

        /// <summary>
        /// Does nothing without a window; otherwise the screenshot command is queued on the window
        /// dispatcher.
        /// </summary>
        public void SaveScreenshotToClipboard()
        {
            if (m_window == null)
                return;

            ((INativeDispatcher)m_window).InvokeAsync(this.MakeScreenshot);
        }

        protected virtual void ApplyFactorySettings()
        {
        }

        /// <summary>
        /// Handler lists keyed by event name, created in the constructor.
        /// </summary>
        private Dictionary<string, List<PluginEventHandler>> EventHandlersCache { get; set; }

        /// <summary>
        /// The name is checked against PluginInfo.SupportedEvents only when its first handler is
        /// added, and later calls reuse the cached list. The same handler can be added twice, and
        /// it then runs once for each registration.
        /// </summary>
        public void SubscribeEvent(string eventName, PluginEventHandler eventHandeler)
        {
            if (!this.EventHandlersCache.TryGetValue(eventName, out List<PluginEventHandler> handlers))
            {
                if (this.PluginInfo.SupportedEvents == null || Array.IndexOf(this.PluginInfo.SupportedEvents, eventName) < 0)
                    throw new Exception(string.Format(loc.key(loc.Provider.PluginUnsupportedEventMessage), this.Name, eventName));

                handlers = new List<PluginEventHandler>();
                this.EventHandlersCache[eventName] = handlers;
            }

            handlers.Add(eventHandeler);
        }

        /// <summary>
        /// Removes one registration; unknown names and missing handlers are ignored.
        /// </summary>
        public void UnSubscribeEvent(string eventName, PluginEventHandler eventHandeler)
        {
            if (this.EventHandlersCache.TryGetValue(eventName, out List<PluginEventHandler> handlers))
                handlers?.Remove(eventHandeler);
        }

        /// <summary>
        /// Invokes a copy of the list, so a handler may subscribe or unsubscribe during the call. A
        /// name with no cached list is skipped when supported and throws when not. A name whose
        /// handlers were all removed still has a list, so it is skipped without the check.
        /// </summary>
        public void RizeEvent(string eventName, params object[] args)
        {
            if (this.EventHandlersCache != null && this.EventHandlersCache.TryGetValue(eventName, out List<PluginEventHandler> handlers))
            {
                foreach (PluginEventHandler handler in new List<PluginEventHandler>(handlers))
                    handler?.Invoke(this, args);
            }
            else if (Array.IndexOf(this.PluginInfo.SupportedEvents, eventName) < 0)
            {
                throw new Exception(string.Format(loc._(loc.Provider.PluginUnsupportedEventMessage), this.Name, eventName));
            }
        }

        /// <summary>
        /// Shared properties and methods are resolved by name through PluginInfo.SharedMembers
        /// against this instance.
        /// </summary>
        public object GetSharedPropertyValue(string propertyName)
        {
            return this.PluginInfo.SharedMembers.GetPropertyValue(this, propertyName);
        }

        public void SetSharedPropertyValue(string propertyName, object value)
        {
            this.PluginInfo.SharedMembers.SetPropertyValue(this, propertyName, value);
        }

        public object InvokeMethod(string methodName, params object[] args)
        {
            return this.PluginInfo.SharedMembers.InvokeMethod(this, methodName, args);
        }

        protected virtual NativeMenuItem ExportDataItem => m_exportDataItem;

        /// <summary>
        /// Builds the header menu from scratch, overwriting the protected item fields with the new
        /// items. Bind appears for any BindingBehaviour except None, and the eight-entry
        /// create-panel submenu only outside full screen. Alerts need AlertsAllowed, help a URL
        /// that is not hidden, and settings AllowSettings. IHeaderContextMenuBuilder services may
        /// then edit the list; OnHeaderMenuButtonClick sets the state-dependent visibility
        /// afterwards.
        /// </summary>
        protected virtual void InitializeHeaderContextMenuItems()
        {
            var items = new List<NativeMenuItem>();

            if (this.PluginInfo.WindowParameters.BindingBehaviour != BindingBehaviour.None)
            {
                items.Add(this.CreateBindMenuItem = new NativeMenuItem
                {
                    Text = loc._(loc.Provider.PluginCreateBindMenu),
                    Action = this.OnBinderClick
                });
            }

            if (!this.FullScreenMode)
            {
                items.Add(this.CreatePanelItem = new NativeMenuItem
                {
                    Text = loc._(loc.Provider.PluginCreatePanelMenu),
                    Items = new List<NativeMenuItem>
                    {
                        this.CreateOpenPanelMenuItem(loc._(loc.Provider.PluginCreatePanelItem1), PluginSettingsPredefinedKeys.CreatePanelPlugin1),
                        this.CreateOpenPanelMenuItem(loc._(loc.Provider.PluginCreatePanelItem2), PluginSettingsPredefinedKeys.CreatePanelPlugin2),
                        this.CreateOpenPanelMenuItem(loc._(loc.Provider.PluginCreatePanelItem3), PluginSettingsPredefinedKeys.CreatePanelPlugin3),
                        this.CreateOpenPanelMenuItem(loc._(loc.Provider.PluginCreatePanelItem4), PluginSettingsPredefinedKeys.CreatePanelPlugin4),
                        this.CreateOpenPanelMenuItem(loc._(loc.Provider.PluginCreatePanelItem5), PluginSettingsPredefinedKeys.CreatePanelPlugin5),
                        this.CreateOpenPanelMenuItem(loc._(loc.Provider.PluginCreatePanelItem6), PluginSettingsPredefinedKeys.CreatePanelPlugin6),
                        this.CreateOpenPanelMenuItem(loc._(loc.Provider.PluginCreatePanelItem7), PluginSettingsPredefinedKeys.CreatePanelPlugin7),
                        this.CreateOpenPanelMenuItem(loc._(loc.Provider.PluginCreatePanelItem8), PluginSettingsPredefinedKeys.CreatePanelPlugin8)
                    }
                });
            }

            this.DuplicatePanelItem = new NativeMenuItem
            {
                Text = loc._(loc.Provider.PluginDuplicatePanelMenu),
                Action = this.OnDuplicatePanelClick,
                Visible = !this.FullScreenMode
            };
            items.Add(this.DuplicatePanelItem);
            items.Add(new NativeMenuSeparator());

            this.SaveTemplateItem = new NativeMenuItem
            {
                Text = loc._(loc.Provider.PluginSaveTemplateMenu),
                Action = this.SaveTemplateClick
            };
            items.Add(this.SaveTemplateItem);

            this.ApplyTemplateItem = new NativeMenuItem { Text = loc._(loc.Provider.PluginApplyTemplateMenu) };
            items.Add(this.ApplyTemplateItem);
            // The entries of this submenu come from GetTemplateMenuItems through
            // ItemsInitizalizationFunc rather than being built here.
            this.ApplyTemplateItem.ItemsInitizalizationFunc = this.GetTemplateMenuItems;

            this.LayoutItem = new NativeMenuItem
            {
                Text = loc._(loc.Provider.PluginSaveAsDefaultMenu),
                Action = this.OnSaveAsDefaultClick,
                Visible = !this.FullScreenMode
            };
            items.Add(this.LayoutItem);
            items.Add(new NativeMenuSeparator());

            this.TopMostItem = new NativeMenuItem
            {
                Text = loc._(loc.Provider.PluginTopMostMenu),
                Action = this.OnTopMostClick,
                IsCheckable = true,
                Checked = false
            };
            items.Add(this.TopMostItem);
            items.Add(new NativeMenuSeparator());

            if (this.AlertsAllowed)
                items.Add(new NativeMenuItem { Text = loc._(loc.Provider.PluginAlertsMenu), Action = this.OnAlertsClick });

            m_exportDataItem = new NativeMenuItem
            {
                Text = loc._(loc.Provider.PluginExportDataMenu),
                Action = this.OnExportDataClick
            };
            // ExportDataItem is virtual, so an override can put an item other than
            // m_exportDataItem in the menu.
            items.Add(this.ExportDataItem);

            this.MakeScreenshotItem = new NativeMenuItem
            {
                Text = loc._(loc.Provider.PluginMakeScreenshotMenu),
                Action = this.OnMakeScreenshotClick
            };
            items.Add(this.MakeScreenshotItem);

            if (!string.IsNullOrEmpty(this.PluginInfo.HelpURL) && !loc.IsHidden(loc.Provider.PluginHelpMenu))
                items.Add(new NativeMenuItem { Text = loc._(loc.Provider.PluginHelpMenu), Action = this.OnHelpClick });

            if (this.PluginInfo.AllowSettings)
                items.Add(new NativeMenuItem { Text = loc._(loc.Provider.PluginSettingsMenu), Action = this.OnSettingsClick });

            if (m_services != null)
            {
                foreach (IHeaderContextMenuBuilder builder in m_services.OfType<IHeaderContextMenuBuilder>())
                    builder.BuildContextMenu(items);
            }

            this.headerContextMenuItems = items;
        }

        private void OnSaveAsDefaultClick(NativeMenuItem item)
        {
            var command = new ApplicationCommandSaveAsDefault { Panel = this };
            Application.Instance.SendCommand(command);
        }

        private void OnSettingsClick(NativeMenuItem item)
        {
            this.ShowPanelSettings(loc.Provider.PluginViewMenu, null);
        }

        /// <summary>
        /// Checks the URL and hidden state again because the F1 key also comes here. When the
        /// branding defines a custom help URL, it replaces HelpUrlPlaceholder in the plugin's URL
        /// before the external browser opens.
        /// </summary>
        private void OnHelpClick(NativeMenuItem item)
        {
            if (string.IsNullOrEmpty(this.PluginInfo.HelpURL) || loc.IsHidden(loc.Provider.PluginHelpMenu))
                return;

            string helpUrl = this.PluginInfo.HelpURL;
            if (!string.IsNullOrEmpty(Application.Instance.BrandingInformation.HelpCustomURL))
                helpUrl = helpUrl.Replace(PluginSettingsPredefinedKeys.HelpUrlPlaceholder, Application.Instance.BrandingInformation.HelpCustomURL);

            Application.Instance.Environment.OpenInExternalBrowser(helpUrl);
        }

        private void OnAlertsClick(NativeMenuItem item)
        {
            this.ShowAlertSettings(loc.Provider.PluginSettingsMergerDefaultHighlightingAlertsVisualGroup);
        }

        /// <summary>
        /// Opens the settings screen with this plugin as marker and owner. It shows a
        /// PluginSettingsMerger of this plugin unless another customizable is given, and passes the
        /// starting group as the value.
        /// </summary>
        protected virtual void ShowPanelSettings(string group = "View", ICustomizable customizable = null)
        {
            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
            {
                Name = PluginSettingsPredefinedKeys.SettingsScreenPluginName,
                Marker = this.ID,
                Owner = this,
                Parameters = new PluginParameters(PluginSettingsPredefinedKeys.CustomizableParameter, customizable ?? new PluginSettingsMerger(this))
                    .Add(PluginSettingsPredefinedKeys.TitleParameter, this.PluginInfo.LocalizedTitle + PluginSettingsPredefinedKeys.SettingsTitleSuffix)
                    .Add(PluginSettingsPredefinedKeys.ValueParameter, group)
            });
        }

        /// <summary>
        /// No-op unless AlertsAllowed. The marker is the ID plus an alerts suffix, which keeps this
        /// screen apart from the panel settings screen.
        /// </summary>
        protected void ShowAlertSettings(string group = "Filter")
        {
            if (!this.AlertsAllowed)
                return;

            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
            {
                Name = PluginSettingsPredefinedKeys.SettingsScreenPluginName,
                Marker = this.ID + PluginSettingsPredefinedKeys.AlertsMarkerSuffix,
                Owner = this,
                Parameters = new PluginParameters(PluginSettingsPredefinedKeys.CustomizableParameter, new PluginAlertsSettings(this))
                    .Add(PluginSettingsPredefinedKeys.TitleParameter, this.PluginInfo.LocalizedTitle + PluginSettingsPredefinedKeys.SettingsTitleSuffix)
                    .Add(PluginSettingsPredefinedKeys.ValueParameter, group)
                    .Add(PluginSettingsPredefinedKeys.TitleParameter, this.PluginInfo.LocalizedTitle + PluginSettingsPredefinedKeys.AlertsTitleSuffix)
            });
        }

        /// <summary>
        /// Every assignment stamps this plugin as CommandSender on each alert. PluginAlertsSettings
        /// therefore reassigns the list after each change, even when it edited the same list.
        /// </summary>
        protected virtual List<AlertData> TableAlertsData
        {
            get => m_tableAlertsData;
            set
            {
                m_tableAlertsData = value;
                foreach (AlertData alert in m_tableAlertsData)
                    alert.CommandSender = this;
            }
        }

        private void OnDuplicatePanelClick(NativeMenuItem item)
        {
            this.DuplicatePanel();
        }

        /// <summary>
        /// Refused while the duplicate item is hidden, for non-Panel plugins and, with a
        /// notification, while locked. The copy opens under this plugin's name with
        /// SettingsToDuplicate and any GetDuplicateParameters value.
        /// </summary>
        public void DuplicatePanel()
        {
            if (this.DuplicatePanelItem != null && !this.DuplicatePanelItem.Visible)
                return;

            if (this.PluginInfo != null && this.PluginInfo.WindowParameters.PluginType != PluginType.Panel)
                return;

            if (this.Locked)
            {
                this.ShowLockedNotification();
                return;
            }

            Rectangle bounds = this.Window.Bounds;
            // The copy is offset by the header height; bounds (100,100,650,248) give
            // (120,120,650,248).
            var initialInfo = new CreatePluginInitialInfo
            {
                Settings = this.SettingsToDuplicate,
                Bounds = new Rectangle(bounds.X + PANEL_HEADER_HEIGHT, bounds.Y + PANEL_HEADER_HEIGHT, bounds.Width, bounds.Height)
            };

            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
            {
                Name = this.Name,
                Parameters = new PluginParameters(PluginSettingsPredefinedKeys.DuplicateParameter, this.GetDuplicateParameters()),
                CreatePluginInitialInfo = initialInfo
            });
        }

        private void OnTopMostClick(NativeMenuItem item)
        {
            this.Window.TopMostNative = !this.Window.TopMostNative;
        }

        private void OnExportDataClick(NativeMenuItem item)
        {
            this.ExportData();
        }

        /// <summary>
        /// Opens the export screen, marked with this plugin's ID, with the data from GetExportData
        /// relabelled with the current Title.
        /// </summary>
        protected virtual void ExportData()
        {
            ExporterData data = this.GetExportData();
            data.PanelName = this.Title;
            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
            {
                Marker = this.ID,
                Owner = this,
                Name = PluginSettingsPredefinedKeys.ExportPluginName,
                Parameters = new PluginParameters().Add(PluginSettingsPredefinedKeys.ValueParameter, data)
            });
        }

        /// <summary>
        /// Saves this plugin, or the panels an override returns, and proposes the custom title as
        /// the template name when one is set.
        /// </summary>
        protected void SaveTemplateClick(NativeMenuItem item)
        {
            List<IPlugin> panels = this.GetPanelsForSaveTemplate();
            var command = new ApplicationCommandSaveTemplate
            {
                Panels = panels,
                WithAdvancedSettings = this.PluginInfo.AllowSaveSymbolAndAccountToTemplate
            };

            if (!string.IsNullOrEmpty(this.CustomTitle))
                command.ProposedName = this.CustomTitle;

            Application.Instance.SendCommand(command);
        }

        /// <summary>
        /// The clicked item's text is the template name, as set by GetTemplateMenuItems.
        /// </summary>
        protected void ApplyTemplateClick(NativeMenuItem item)
        {
            var command = new ApplicationCommandGetSettingsFromTemplate
            {
                TemplateName = item.Text,
                PluginName = this.PluginInfo.Name,
                Callback = this.ApplyTemplate
            };
            Application.Instance.SendCommand(command);
        }

        /// <summary>
        /// The template's accounts are nulled, its symbols removed and ChildMode dropped. A
        /// subclass filter then runs, and the remaining settings apply through the Settings setter.
        /// Failures are logged, and a null list changes nothing.
        /// </summary>
        protected virtual void ApplyTemplate(IList<SettingItem> settings)
        {
            try
            {
                if (settings != null)
                {
                    ClearAccounts(settings);
                    ClearSymbols(settings);
                    settings = this.FilterSettingsForDublicate(settings);
                    settings = this.FilterSettingsBeforeApplyTemplate(settings);
                    this.Settings = settings;
                }
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
        }

        public virtual List<IPlugin> GetPanelsForSaveTemplate()
        {
            return new List<IPlugin> { this };
        }

        protected virtual ExporterData GetExportData()
        {
            return new ExporterData { PanelName = this.Title };
        }

        public virtual object GetDuplicateParameters()
        {
            return null;
        }

        /// <summary>
        /// Opens the header menu as if the action button had been clicked.
        /// </summary>
        public void ShowHeaderContextMenu()
        {
            this.OnHeaderMenuButtonClick(string.Empty, null);
        }

        /// <summary>
        /// Rebuilds the items, then sets their visibility. Export follows AllowDataExport. Save
        /// template needs templates allowed and neither child mode nor full screen; apply template
        /// needs templates and no full screen. Bind needs Bindable and not child, locked or full
        /// screen. Top-most is hidden for a child or without a window, and otherwise shows the
        /// window's current state.
        /// </summary>
        private void OnHeaderMenuButtonClick(string elementId, object args)
        {
            m_headerContextMenu.Position = this.Window.Mouse.Position;
            m_headerContextMenu.Items = this.HeaderContextMenuItems;

            if (this.ExportDataItem != null)
                this.ExportDataItem.Visible = this.AllowDataExport;

            if (this.SaveTemplateItem != null)
                this.SaveTemplateItem.Visible = this.AllowSaveTemplates && !this.ChildMode && !this.FullScreenMode;

            if (this.ApplyTemplateItem != null)
                this.ApplyTemplateItem.Visible = this.AllowSaveTemplates && !this.FullScreenMode;

            if (this.CreateBindMenuItem != null)
                this.CreateBindMenuItem.Visible = this.PluginInfo.WindowParameters.BindingBehaviour == BindingBehaviour.Bindable && !this.ChildMode && !this.Locked && !this.FullScreenMode;

            if (this.Window == null || this.ChildMode)
                this.TopMostItem.Visible = false;
            else if (this.TopMostItem != null)
                this.TopMostItem.Checked = this.Window.TopMostNative;

            this.ShowHeaderContextMenu(m_headerContextMenu);
        }

        /// <summary>
        /// Starts plugin selection for binding, with this plugin as initiator, through
        /// Window.Invoke.
        /// </summary>
        protected void OnBinderClick(NativeMenuItem item)
        {
            this.Window.Invoke(() => Application.Instance.SendCommand(new ApplicationCommandSelectPlugins { Initiator = this }));
        }

        private void OnShowToolBarClick(NativeMenuItem item)
        {
            if (this.TopToolBar == null)
                return;

            this.ShowToolBar = item.Checked;
        }

        /// <summary>
        /// The action reads CurrentSymbol and CurrentAccount when it is clicked, not when the menu
        /// is built, so the new panel opens with what this plugin shows at that moment.
        /// </summary>
        private NativeMenuItem CreateOpenPanelMenuItem(string text, string pluginName)
        {
            return new NativeMenuItem
            {
                Text = text,
                Action = item => Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
                {
                    Name = pluginName,
                    Parameters = new PluginParameters()
                        .Add(PluginSettingsPredefinedKeys.SymbolParameter, this.CurrentSymbol)
                        .Add(PluginSettingsPredefinedKeys.AccountParameter, this.CurrentAccount)
                })
            };
        }

        /// <summary>
        /// The base has no symbol: it returns null and ignores assignments. Subclasses override it,
        /// and settings, title, populate, drag and drop, rollover and connection dependency all
        /// read it.
        /// </summary>
        public virtual Symbol CurrentSymbol
        {
            get => null;
            set { }
        }

        public virtual Account CurrentAccount
        {
            get => null;
            set { }
        }

        protected ICustomPluginTitle CustomPluginTitle { get; set; }

        protected void UpdateTitle()
        {
            // Builds two texts. windowText is the plain title, or a non-Suffix custom title, for
            // the native window. titleBuilder also takes a Suffix custom title and the full-screen
            // marker, for the caption. For example, "Chart" with suffix " X" in full screen
            // captions "Chart X", the separator and the full-screen text, while the native text
            // stays "Chart".
            var titleBuilder = new StringBuilder(loc._(this.Title, this.PluginInfo.FolderName));
            string windowText = titleBuilder.ToString();
            if (this.CustomPluginTitle != null)
            {
                if (this.CustomPluginTitle.Type == ICustomPluginTitleType.Suffix)
                {
                    titleBuilder.Append(this.CustomPluginTitle.Text);
                }
                else
                {
                    titleBuilder = new StringBuilder(this.CustomPluginTitle.Text);
                    windowText = titleBuilder.ToString();
                }
            }

            if (this.FullScreenMode)
                titleBuilder.Append(PluginSettingsPredefinedKeys.FullScreenTitleSeparator + loc._(loc.Provider.PluginFullScreenTitle));

            if (this.CaptionRenderer != null)
                this.CaptionRenderer.Text = titleBuilder.ToString();
            else
                this.Window.Browser?.UpdateHtml(PluginHtmlElements.WindowTitleText, HtmlAction.SetInnerHtml, WebUtility.HtmlEncode(titleBuilder.ToString()));

            m_window.Text = windowText;

            // A historical symbol is always labelled historical; otherwise the symbol's connection
            // decides. The account's connection is read only when the symbol set no flag, the
            // account is not Fake and it shares the symbol's connection, so a plugin without a
            // symbol is never labelled from its account.
            try
            {
                bool simulated = false;
                string simulationText = string.Empty;
                Symbol symbol = this.CurrentSymbol;
                if (symbol != null && symbol.State != BusinessObjectState.Fake)
                {
                    if (symbol is HistoricalSymbol)
                    {
                        simulated = true;
                        simulationText = loc.key(loc.Provider.PluginHistoricalDataLabel);
                    }
                    else
                    {
                        Connection connection = Core.Instance.Connections[symbol.ConnectionId];
                        if (connection != null)
                            this.GetSimulationState(connection, ref simulationText, ref simulated);
                    }
                }

                if (!simulated)
                {
                    Account account = this.CurrentAccount;
                    if (account != null && account.State != BusinessObjectState.Fake && symbol != null && account.ConnectionId == symbol.ConnectionId)
                    {
                        Connection connection = Core.Instance.Connections[account.ConnectionId];
                        if (connection != null)
                            this.GetSimulationState(connection, ref simulationText, ref simulated);
                    }
                }

                this.SetSimulationState(simulated, simulationText);

                // A symbol counts as mapped only when Core has a map state for it and that state
                // is active.
                SymbolMapState mapState = default;
                bool isMapped = symbol != null && Core.Instance.SymbolsMapping.TryGetSymbolMapState(symbol, ref mapState) && mapState.IsActive;
                this.UpdateMappedState(isMapped);
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }

            // Vendor flags for the caption renderer come from the symbol's connection; errors here
            // are swallowed.
            try
            {
                if (this.CaptionRenderer != null)
                {
                    this.CaptionRenderer.IsWeltenoData = this.CurrentSymbol != null && this.CurrentSymbol.Connection?.VendorName == PluginSettingsPredefinedKeys.WeltenoVendorName;
                    this.CaptionRenderer.IsDxFeedData = this.CurrentSymbol != null && (this.CurrentSymbol.Connection?.VendorName == PluginSettingsPredefinedKeys.DxFeedVendorName || this.CurrentSymbol.Connection?.VendorName == PluginSettingsPredefinedKeys.DxFeedAlternativeVendorName);
                }
            }
            catch
            {
            }

            // TitleWithDetails changes and OnTitleChanged fires only when the caption text
            // differs, so repeated refreshes raise nothing.
            if (this.TitleWithDetails != titleBuilder.ToString())
            {
                this.TitleWithDetails = titleBuilder.ToString();
                this.OnTitleChanged?.Invoke(this);
            }
        }

        /// <summary>
        /// The simulator vendor takes precedence over the connection type. Demo, Simulation and
        /// Paper each set their own label; any other type leaves both ref values, so the caller's
        /// false and empty text stand.
        /// </summary>
        private void GetSimulationState(Connection connection, ref string simulationText, ref bool simulated)
        {
            if (connection.VendorName == PluginSettingsPredefinedKeys.SimulatorVendorName)
            {
                simulationText = loc.key(loc.Provider.PluginSimulatorLabel);
                simulated = true;
                return;
            }

            switch (connection.Type)
            {
                case ConnectionType.Demo:
                    simulationText = loc.key(loc.Provider.PluginDemoConnectionLabel);
                    simulated = true;
                    break;
                case ConnectionType.Simulation:
                    simulationText = loc.key(loc.Provider.PluginSimulationConnectionLabel);
                    simulated = true;
                    break;
                case ConnectionType.Paper:
                    simulationText = loc.key(loc.Provider.PluginPaperConnectionLabel);
                    simulated = true;
                    break;
            }
        }

        /// <summary>
        /// The label text is written only in simulation mode, but visibility is set every time.
        /// OnSimulationStateChanged fires only when the flag or the text actually changed.
        /// </summary>
        protected virtual void SetSimulationState(bool simulationMode, string text)
        {
            bool changed = this.isSimulated != simulationMode || this.SimulationText != text;
            this.isSimulated = simulationMode;
            this.SimulationText = text;

            if (simulationMode)
            {
                this.Window.Browser?.UpdateHtml(PluginHtmlElements.SimulatedLabel, HtmlAction.SetInnerHtml, loc._(text));
                if (this.CaptionRenderer != null)
                    this.CaptionRenderer.SimulatedText = loc._(text);
            }

            this.Window.Browser?.UpdateHtml(PluginHtmlElements.SimulatedLabel, HtmlAction.SetVisible, simulationMode ? PluginHtmlElements.VisibleValue : PluginHtmlElements.HiddenValue);
            if (this.CaptionRenderer != null)
                this.CaptionRenderer.IsSimulated = simulationMode;

            if (changed)
                this.OnSimulationStateChanged?.Invoke(this);
        }

        public event Action<Plugin> OnSimulationStateChanged;

        /// <summary>
        /// Visibility is always set; the upper-case label text is written only when the symbol is
        /// mapped.
        /// </summary>
        protected virtual void UpdateMappedState(bool isMapped)
        {
            this.Window.Browser?.UpdateHtml(PluginHtmlElements.MappedLabel, HtmlAction.SetVisible, isMapped ? PluginHtmlElements.VisibleValue : PluginHtmlElements.HiddenValue);
            if (this.CaptionRenderer != null)
            {
                this.CaptionRenderer.IsMappedSymbol = isMapped;
                this.CaptionRenderer.BGisDirty();
            }

            if (isMapped)
                this.Window.Browser?.UpdateHtml(PluginHtmlElements.MappedLabel, HtmlAction.SetInnerHtml, loc._(loc.Provider.PluginMappedSymbolLabel).ToUpper());
        }

        /// <summary>
        /// Acts only when a caption renderer exists; OnDelayStateChanged fires only when the delay
        /// value changed.
        /// </summary>
        protected void UpdateDelayState(int delayValueMs)
        {
            if (this.CaptionRenderer != null)
            {
                bool changed = this.CaptionRenderer.DelayValueMs != delayValueMs;
                this.CaptionRenderer.DelayValueMs = delayValueMs;
                this.CaptionRenderer.BGisDirty();
                if (changed)
                    this.OnDelayStateChanged?.Invoke(this);
            }
        }

        public event Action<Plugin> OnDelayStateChanged;

        public string TitleWithDetails { get; private set; }

        public event Action<Plugin> OnTitleChanged;

        /// <summary>
        /// Skipped in child mode. The page size is read on a background task and 16 pixels are
        /// added to each side, so 400x300 becomes 416x316. The window resizes only when both values
        /// came back, but the callback runs either way.
        /// </summary>
        public virtual void AutoSizeWindowToHTMLContent(Action callback = null)
        {
            try
            {
                if (m_childMode)
                    return;

                Task.Factory.StartNew(() =>
                {
                    Size size = Size.Empty;
                    NativeJavascriptResponse widthResponse = ((IHtmlBindable)this.Window.Browser).GetHtmlValue(null, HtmlGetValueAction.GetWindowSize, PluginHtmlElements.WindowWidth);
                    if (widthResponse.Result is int width)
                        size.Width = width + 16;

                    NativeJavascriptResponse heightResponse = ((IHtmlBindable)this.Window.Browser).GetHtmlValue(null, HtmlGetValueAction.GetWindowSize, PluginHtmlElements.WindowHeight);
                    if (heightResponse.Result is int height)
                        size.Height = height + 16;

                    if (size.Width != 0 && size.Height != 0)
                        m_window.Size = size;

                    callback?.Invoke();
                });
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
        }

        /// <summary>
        /// Border adds 3 on every side, and a header adds 20 at the top, so both shown give top 23
        /// and 3 elsewhere.
        /// </summary>
        protected NativeThickness NonClientMargin
        {
            get
            {
                var margin = new NativeThickness();
                if (this.BorderVisible)
                    margin.Add(3d, 3d, 3d, 3d);

                if (this.HeaderVisible)
                    margin.AddTop(20d);

                return margin;
            }
        }

        /// <summary>
        /// Pins the caption renderer to the top, 20 high, inside a 3-pixel margin. Subclasses
        /// extend this for their own content.
        /// </summary>
        protected virtual void OnLayoutUpdated()
        {
            if (this.CaptionRenderer != null)
            {
                this.CaptionRenderer.Layout.Margin = new NativeThickness(3d);
                this.CaptionRenderer.Layout.VerticalAlignment = NativeVerticalAlignment.Top;
                this.CaptionRenderer.Layout.Height = 20d;
            }
        }

        public void UpdateLayout()
        {
            this.OnLayoutUpdated();
        }

        /// <summary>
        /// Escape first leaves full screen. An unhandled Escape closes plugins of type Other, and
        /// an unhandled F1 opens help when a help URL exists. Each branch marks the key handled, so
        /// the later ones skip it.
        /// </summary>
        public virtual void OnKeyDown(NativeKeyEventArgs ev)
        {
            if (ev.Key == NativeKey.Escape && this.FullScreenMode)
            {
                Application.Instance.SendCommand(new ApplicationCommandSetFullScreenMode { Plugin = this, Fullscreen = false });
                ev.Handled = true;
            }

            if (ev.Key == NativeKey.Escape && !ev.Handled && this.PluginInfo.WindowParameters.PluginType == PluginType.Other && this.Window != null)
            {
                this.Window.Close(PluginClosingContext.Unknown);
                ev.Handled = true;
            }

            if (ev.Key == NativeKey.F1 && !ev.Handled && !string.IsNullOrEmpty(this.PluginInfo.HelpURL))
            {
                this.OnHelpClick(null);
                ev.Handled = true;
            }
        }

        public virtual void OnKeyUp(NativeKeyEventArgs ev)
        {
        }

        /// <summary>
        /// Swaps ID when the map holds it. Equality and hashing use ID, so re-ID a plugin only
        /// while it is outside hashed collections.
        /// </summary>
        public virtual void ReplaceGUID(Dictionary<string, string> guidMaps)
        {
            if (guidMaps.TryGetValue(this.ID, out string newId))
                this.ID = newId;
        }

        public WindowCaptionRenderer CaptionRenderer { get; private set; }

        /// <summary>
        /// Used only for windows without a browser; the renderer's action and full-screen buttons
        /// open the header menu and toggle full screen.
        /// </summary>
        protected virtual void InitializeCaptionRenderer()
        {
            this.CaptionRenderer = new WindowCaptionRenderer(this.Window);
            this.CaptionRenderer.Initialize();
            this.CaptionRenderer.OnActionButtonClick += this.ShowHeaderContextMenu;
            this.CaptionRenderer.OnFullscreenButtonClick += this.ToggleFullScreen;
        }

        public virtual void OnThemeChanged()
        {
            try
            {
                m_window?.OnThemeChanged();
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
        }

        /// <summary>
        /// First tries FolderName/ResourcesFolder/ImagesFolder/name through Resources, then the
        /// embedded resource named assembly name + separator + name. That copy is made with new
        /// Bitmap(source) so it stays valid after the stream is disposed. Returns null when both
        /// fail.
        /// </summary>
        protected Bitmap LoadImageFromResources(string name)
        {
            try
            {
                Bitmap image = Resources.LoadImage(Path.Combine(this.PluginInfo.FolderName, PluginSettingsPredefinedKeys.ResourcesFolder, PluginSettingsPredefinedKeys.ImagesFolder, name));
                if (image != null)
                    return image;
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }

            try
            {
                Assembly assembly = this.GetType().GetTypeInfo().Assembly;
                using (Stream stream = assembly.GetManifestResourceStream(assembly.GetName().Name + PluginSettingsPredefinedKeys.ResourceNamespaceSeparator + name))
                using (Bitmap source = new Bitmap(stream))
                    return new Bitmap(source);
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }

            return null;
        }

        /// <summary>
        /// Plugins that are not panels depend on no connection. A panel with neither symbol nor
        /// account depends on all connections. Otherwise the dependency lists the symbol's
        /// connections plus the account's connection, without duplicates; a symbol and an account
        /// both on A give [A].
        /// </summary>
        public virtual ConnectionDependency GetConnectionStateDependency()
        {
            PluginInfo pluginInfo = this.PluginInfo;
            if (pluginInfo == null || pluginInfo.WindowParameters.PluginType != PluginType.Panel)
                return ConnectionDependency.NoDependency;

            if (this.CurrentSymbol == null && this.CurrentAccount == null)
                return ConnectionDependency.TotalDependency;

            var connectionIds = new List<string>();
            if (this.CurrentSymbol != null)
            {
                ConnectionDependency symbolDependency = this.CurrentSymbol.GetConnectionStateDependency();
                connectionIds.AddRange(symbolDependency.DependentConnectionsIds);
            }

            if (this.CurrentAccount != null)
                connectionIds.Add(this.CurrentAccount.ConnectionId);

            return new ConnectionDependency
            {
                Behavior = ConnectionDependencyBehavior.SpecifiedConnections,
                DependentConnectionsIds = connectionIds.Distinct().ToArray()
            };
        }

        /// <summary>
        /// Ignored before the plugin is Populated; afterwards the selection is redone and texts
        /// re-applied under the lock.
        /// </summary>
        public virtual void OnConnectionStateChanged(Connection connection, ConnectionStateChangedEventArgs e)
        {
            if (this.PluginState < PluginState.Populated)
                return;

            lock (r_connectionStateLocker)
            {
                this.Populate(null);
                this.Localize();
            }
        }

        /// <summary>
        /// Returns true to cancel the pending native close and false to let it proceed. A user
        /// close first shows a yes/no confirmation when UseCloseConfirmation is set; other
        /// contexts, or a plugin already closed, pass straight through.
        /// </summary>
        public virtual bool Close(Action onSuccess, PluginClosingContext context = PluginClosingContext.Unknown)
        {
            // IsClosedAlready is set before the window closes, so the closing event this raises is
            // not confirmed a second time.
            void CloseWindow()
            {
                DelegateExtensions.InvokeSafely(onSuccess);
                this.IsClosedAlready = true;
                this.Window?.Close(PluginClosingContext.Unknown);
            }

            if (context == PluginClosingContext.User && !this.IsClosedAlready)
            {
                if (this.UseCloseConfirmation)
                {
                    var parameters = new MessageBoxParameters
                    {
                        Message = loc._(loc.Provider.PluginCloseConfirmationPrefix + this.PluginInfo.Title + loc.Provider.PluginCloseConfirmationSuffix),
                        Buttons = MessageBoxButton.YesNo,
                        AllowShowNextTime = this.AllowShowNextTimeOnClosing,
                        NotShowNextTime = false
                    };
                    // Unless disallowed, ticking "don't show again" turns off later confirmations.
                    // Yes closes on the window dispatcher, and No leaves the window open.
                    parameters.Callback = result =>
                    {
                        if (this.AllowShowNextTimeOnClosing)
                            this.UseCloseConfirmation = !parameters.NotShowNextTime;

                        if (result == MessageBoxResult.Yes)
                        {
                            ((INativeDispatcher)this.Window).InvokeAsync(() =>
                            {
                                CloseWindow();
                                return true;
                            });
                        }
                    };

                    Application.Instance.Notifications.ShowMessageBox(parameters, this.ID);
                    return true;
                }

                CloseWindow();
            }

            return false;
        }

        protected virtual bool AllowShowNextTimeOnClosing { get; } = true;

        public virtual bool UseCloseConfirmation { get; set; }

        /// <summary>
        /// Hotkeys are looked up in PluginInfo.Hotkeys and run against this plugin.
        /// </summary>
        public bool ProcessHotkey(NativeKeyEventArgs args, object sender)
        {
            return this.PluginInfo.Hotkeys.TryExecuteHotkey(this, args);
        }

        public virtual bool ContainsActiveAlgoLogic()
        {
            return false;
        }

        protected virtual void OnFocusChanged()
        {
            this.UpdateFocusState();
        }

        /// <summary>
        /// The browser whose focus decides whether keys go to an input; subclasses with several
        /// browsers return the active one.
        /// </summary>
        protected virtual IHTMLNativeControl GetActiveBrowser()
        {
            return m_window?.Browser;
        }

        /// <summary>
        /// Returns false unless the active browser has native focus; Escape and Enter always return
        /// false, so they are not treated as typing. Otherwise the page is asked whether an element
        /// matching the focused-input selector exists, and a missing or non-boolean answer counts
        /// as false.
        /// </summary>
        public static bool IsInputFocused(Plugin plugin, NativeKeyEventArgs e)
        {
            if (!(plugin.GetActiveBrowser()?.FocusedNative ?? false) || e.Key == NativeKey.Escape || e.Key == NativeKey.Enter)
                return false;

            object result = ((IHtmlBindable)plugin.GetActiveBrowser()).GetHtmlValue(PluginHtmlElements.FocusedInputSelector, HtmlGetValueAction.IsElementExists, PluginHtmlElements.InputElementsSelector)?.Result;
            return result is bool exists && exists;
        }

        /// <summary>
        /// Same gate as IsInputFocused, but asks the page whether any input has focus.
        /// </summary>
        public static bool IsAnyInputFocused(Plugin plugin, NativeKeyEventArgs e)
        {
            if (!(plugin.GetActiveBrowser()?.FocusedNative ?? false) || e.Key == NativeKey.Escape || e.Key == NativeKey.Enter)
                return false;

            object result = ((IHtmlBindable)plugin.GetActiveBrowser()).GetHtmlValue(string.Empty, HtmlGetValueAction.IsAnyInputFocused, null)?.Result;
            return result is bool focused && focused;
        }

        /// <summary>
        /// Returns null rather than an empty sequence when there is no symbol.
        /// </summary>
        public virtual IEnumerable<Symbol> GetUsedSymbols()
        {
            if (this.CurrentSymbol == null)
                return null;

            return new[] { this.CurrentSymbol };
        }

        /// <summary>
        /// Replaces the current symbol with its mapped symbol, re-resolved through Core; with no
        /// symbol, no map or no entry, nothing changes.
        /// </summary>
        public virtual void Rollover(RolloverParameters parameters, CancellationToken token)
        {
            if (this.CurrentSymbol == null || parameters?.SymbolsMap == null || !parameters.SymbolsMap.TryGetValue(this.CurrentSymbol, out Symbol newSymbol))
                return;

            this.CurrentSymbol = Core.Instance.GetSymbol(newSymbol.CreateInfo());
        }

        /// <summary>
        /// configureAction runs before Initialize(this), so the configuration is in place when the
        /// service attaches. Registration order is also the order used for settings, menu building
        /// and disposal.
        /// </summary>
        protected TService RegisterService<TService>(Action<TService> configureAction = null)
            where TService : IPluginService, new()
        {
            var service = new TService();
            configureAction?.Invoke(service);
            service.Initialize(this);

            if (m_services == null)
                m_services = new List<IPluginService>();

            m_services.Add(service);
            return service;
        }

        /// <summary>
        /// Matches the exact runtime type, not subclasses, and returns the first match or default.
        /// </summary>
        protected TService GetService<TService>()
            where TService : IPluginService
        {
            IPluginService service = m_services?.FirstOrDefault(s => s.GetType() == typeof(TService));
            if (service == null)
                return default;

            return service.Cast<TService>();
        }

        protected bool TryGetService<TService>(out TService service)
            where TService : IPluginService
        {
            service = this.GetService<TService>();
            return service != null;
        }

        /// <summary>
        /// Plugins are equal when they share an ID.
        /// </summary>
        public bool Equals(Plugin other)
        {
            if (other == null)
                return false;

            if (ReferenceEquals(this, other))
                return true;

            return this.ID == other.ID;
        }

        public override bool Equals(object obj)
        {
            if (obj == null)
                return false;

            if (ReferenceEquals(this, obj))
                return true;

            // Equals(object) also requires the same runtime type, while Equals(Plugin) compares
            // only IDs.
            if (obj.GetType() != this.GetType())
                return false;

            return this.Equals((Plugin)obj);
        }

        /// <summary>
        /// The hash follows ID, so it changes when ReplaceGUID changes the ID.
        /// </summary>
        public override int GetHashCode()
        {
            return this.ID.GetHashCode();
        }

        private void OnWindowActivated()
        {
            this.OnFocusChanged();
        }

        private void OnWindowDeactivated(INativeWindow window)
        {
            this.OnFocusChanged();
        }

        /// <summary>
        /// Returns true only to fit the dispatcher's delegate shape.
        /// </summary>
        private bool RedrawBrowser()
        {
            this.Window.Browser?.Redraw();
            return true;
        }

        /// <summary>
        /// Reads m_locked when it runs, so the latest value is applied even if Locked changed again
        /// before the dispatcher ran it.
        /// </summary>
        private bool ApplyWindowLock()
        {
            this.Window.Locked = m_locked;
            return true;
        }

        private void EnterFullScreen()
        {
            if (this.PluginInfo.WindowParameters.AllowFullScreenButton)
                Application.Instance.SendCommand(new ApplicationCommandSetFullScreenMode { Plugin = this, Fullscreen = true });
        }

        /// <summary>
        /// Only Normal and Maximized toggle; a minimized window is left as it is.
        /// </summary>
        private bool ToggleMaximize()
        {
            if (m_window.WindowState == NativeWindowState.Normal)
                this.Window.WindowState = NativeWindowState.Maximized;
            else if (m_window.WindowState == NativeWindowState.Maximized)
                this.Window.WindowState = NativeWindowState.Normal;

            return true;
        }

        private bool MakeScreenshot()
        {
            Application.Instance.SendCommand(new ApplicationCommandMakeScreenshot { Window = this.Window });
            return true;
        }

        /// <summary>
        /// Asks for this plugin's template names and turns each into an item that applies that
        /// template. The list is read right after SendCommand returns, so only names delivered to
        /// the callback by then appear.
        /// </summary>
        private List<NativeMenuItem> GetTemplateMenuItems()
        {
            List<string> templateNames = new List<string>();
            var command = new ApplicationCommandGetTemplatesForPlugin
            {
                PluginName = this.PluginInfo.Name,
                Callback = names => templateNames = names
            };
            Application.Instance.SendCommand(command);

            var items = new List<NativeMenuItem>();
            if (templateNames != null)
            {
                foreach (string templateName in templateNames)
                    items.Add(new NativeMenuItem { Text = templateName, Action = this.ApplyTemplateClick });
            }

            return items;
        }

        private void OnMakeScreenshotClick(NativeMenuItem item)
        {
            this.SaveScreenshotToClipboard();
        }

        /// <summary>
        /// Does nothing unless the full-screen button is allowed; otherwise it requests the
        /// opposite of the current mode.
        /// </summary>
        private void ToggleFullScreen()
        {
            if (this.PluginInfo.WindowParameters.AllowFullScreenButton)
                Application.Instance.SendCommand(new ApplicationCommandSetFullScreenMode { Plugin = this, Fullscreen = !this.FullScreenMode });
        }
    }
}
