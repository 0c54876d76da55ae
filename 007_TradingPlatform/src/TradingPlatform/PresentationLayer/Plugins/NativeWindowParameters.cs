namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>
    /// Represents the set of native window parameters
    /// that are used for native window settings configuration.
    /// </summary>
    public record NativeWindowParameters
    {
        /// <summary>
        /// Gets or sets a parameter, which determines whether a native window has a border and titlebar or other window decorations.
        /// </summary>
        public bool HeaderVisible { get; set; } = true;

        /// <summary>
        /// Gets or sets a parameter that specifies whether the native window has a border and titlebar or other window decorations,
        /// supports transparency and documents that it is a graphical object.
        /// </summary>
        public NativeWindowStyle WindowStyle { get; set; } = NativeWindowStyle.SingleBorderWindow;

        /// <summary>
        /// Gets or sets a The parameter, which resizes the native window.
        /// </summary>
        public NativeResizeMode ResizeMode { get; set; } = NativeResizeMode.CanResize;

        /// <summary>
        /// Gets or sets a parameter, which determines whether a native window is composited with windows beneath it.
        /// </summary>
        public bool AllowsTransparency { get; set; } = false;

        /// <summary>
        ///  Gets or sets a parameter, which determines the opacity level of the native window.
        /// </summary>
        public double Opacity { get; set; } = 1;

        /// <summary>
        /// Gets or sets a parameter, which determines how the native window is viewed by the user and application.
        /// </summary>
        public NativeWindowBehavior WindowBehavior { get; set; } = NativeWindowBehavior.NormalWindow;


        /// <summary>
        /// Gets or sets a parameter, which determines how close button offset along X.
        /// </summary>
        public int CloseButtonOffsetX { get; set; } = 0;

        /// <summary>
        /// Gets or sets a parameter, which determines how the singleton window is automatically closed.
        /// </summary>
        public SingletonRepeatedClick SingletonRepeatedClick { get; set; } = SingletonRepeatedClick.None;

        /// <summary>
        /// Gets or sets a parameter, which determines whether some parts will be stored into the plugin folder and by what rule.
        /// </summary>
        public CachingBehavior CachingBehavior { get; set; } = CachingBehavior.None;

        /// <summary>
        /// Gets or sets a parameter, which determines how plugin will be saved.
        /// </summary>
        public PluginType PluginType { get; set; } = PluginType.Other;

        /// <summary>
        /// Determines whether the window is a control panel.
        /// </summary>
        public bool IsControlPanel;

        /// <summary>
        /// Gets or sets a parameter, which determines whether a window supports sticking to other platform menus and plugins.
        /// </summary>
        public StickyWindowBehavior StickingEnabled { get; set; } = StickyWindowBehavior.AllowSticking;

        /// <summary>
        /// Gets or sets a parameter which sets TextRenderingHint.ClearTypeGridFit + Compositing.HighQuality quality for a plugin native window.
        /// </summary>
        public bool EnableAntiflickerSystem { get; set; } = true;

        /// <summary>
        /// Gets or sets a parameter which determines whether a window will be shown on taskbar. This property is not applicable for panel windows.
        /// </summary>
        public bool ShowInTaskbar { get; set; } = true;

        /// <summary>
        /// Gets or sets a parameter which allows user to drop something into NativeWindow. 
        /// AllowDrop to false value is set by default.
        /// </summary>
        public bool AllowDrop { get; set; } = false;

        /// <summary>
        /// Gets or sets the parameter  that determines whether a window can receive changes to the selected instrument when InstrumentSelector is used.
        /// </summary>
        public BindingBehaviour BindingBehaviour { get; set; } = BindingBehaviour.None;

        /// <summary>
        /// Gets or sets a parameter which sets window Topmost property. 
        /// </summary>
        public bool Topmost { get; set; } = false;

        /// <summary>
        /// Gets or sets a parameter which determines that the NativeWindow plugin resizes child components.
        /// Use resize functions from the plugin to decrease the number of resize calls.
        /// Not related to <see cref="TradingPlatform.BusinessLayer.IContainerPlugin"/> child components.
        /// </summary>
        public bool ContainerPluginWithResizeChilds { get; set; } = false;

        /// <summary>
        /// Backing fields default to true, so every header button is visible unless a caller turns
        /// it off.
        /// </summary>
        private bool _allowActionsButton = true;
        /// <summary>
        /// Gets or sets a parameter which sets PanelActionsButton visible/invisible (if host supports).
        /// </summary>
        public bool AllowActionsButton
        {
            get { return _allowActionsButton; }
            set { _allowActionsButton = value; }
        }

        /// <summary>
        /// Whether the button is actually shown still depends on the host supporting it.
        /// </summary>
        private bool _allowCloseButton = true;
        /// <summary>
        /// Gets or sets a parameter which sets PanelCloseButton visible/invisible (if host supports).
        /// </summary>
        public bool AllowCloseButton
        {
            get { return _allowCloseButton; }
            set { _allowCloseButton = value; }
        }

        private bool _allowMaximizeButton = true;
        /// <summary>
        /// Gets or sets a parameter which sets PanelMaximizeButton visible/invisible (if host supports).
        /// </summary>
        public bool AllowMaximizeButton
        {
            get { return _allowMaximizeButton; }
            set { _allowMaximizeButton = value; }
        }

        private bool _allowFullScreenButton = true;
        /// <summary>
        /// Gets or sets a parameter which sets WindowFullScreenButton visible/invisible (if host supports).
        /// </summary>
        public bool AllowFullScreenButton
        {
            get { return _allowFullScreenButton; }
            set { _allowFullScreenButton = value; }
        }

        /// <summary>
        /// Defaults to Automatic; the copy constructor carries this value over.
        /// </summary>
        public BrowserUsageType BrowserUsageType { get; set; } = BrowserUsageType.Automatic;

        /// <summary>
        /// Determines default type of window position on program launch
        /// </summary>
        public NativeWindowDefaultPositionType WindowDefaultPositionType = NativeWindowDefaultPositionType.CenterScreen;

        /// <summary>
        /// Determines default type of window size
        /// </summary>
        public NativeWindowDefaultSizeType WindowDefaultSizeType;

        /// <summary>
        /// Default native window settings
        /// </summary>
        public NativeWindowParameters() { }

        /// <summary>
        /// Copy native window settings
        /// </summary>
        public NativeWindowParameters(NativeWindowParameters original)
        {
            // Only the listed members are copied; IsControlPanel, SingletonRepeatedClick,
            // EnableAntiflickerSystem, AllowDrop, Topmost, ContainerPluginWithResizeChilds and
            // both default position and size types keep their defaults, so a copy can differ from
            // its source on those.
            WindowStyle = original.WindowStyle;
            ResizeMode = original.ResizeMode;
            AllowsTransparency = original.AllowsTransparency;
            Opacity = original.Opacity;
            WindowBehavior = original.WindowBehavior;
            CachingBehavior = original.CachingBehavior;
            PluginType = original.PluginType;
            StickingEnabled = original.StickingEnabled;
            BindingBehaviour = original.BindingBehaviour;
            HeaderVisible = original.HeaderVisible;
            ShowInTaskbar = original.ShowInTaskbar;
            AllowActionsButton = original.AllowActionsButton;
            AllowCloseButton = original.AllowCloseButton;
            AllowMaximizeButton = original.AllowMaximizeButton;
            AllowFullScreenButton = original.AllowFullScreenButton;
            CloseButtonOffsetX = original.CloseButtonOffsetX;
            // Adding a property to this class also means adding it here, or copies will silently
            // fall back to the default value.
            BrowserUsageType = original.BrowserUsageType;
        }

        /// <summary>
        /// Creates native window parameters for a screen window
        /// </summary>
        public static NativeWindowParameters Screen
        {
            // A borderless, transparent, fixed-size window with no header, not stickable and not
            // bound to instrument selection; only the close button stays enabled among the header
            // buttons.
            get
            {
                // Each read builds a new instance, so callers may change the result without
                // affecting later reads of Screen.
                return new NativeWindowParameters()
                {
                    WindowStyle = NativeWindowStyle.None,
                    AllowsTransparency = true,
                    ResizeMode = NativeResizeMode.NoResize,
                    StickingEnabled = StickyWindowBehavior.None,
                    PluginType = PluginType.Other,
                    BindingBehaviour = BindingBehaviour.None,
                    HeaderVisible = false,
                    ShowInTaskbar = true,
                    AllowActionsButton = false,
                    AllowCloseButton = true,
                    AllowMaximizeButton = false,
                    AllowFullScreenButton = false
                };
            }
        }

        /// <summary>
        /// Creates native window parameters for a panel window
        /// </summary>
        public static NativeWindowParameters Panel
        {
            // A resizable, stickable panel that follows instrument selection, opens centered at a
            // constant default size and shows all header buttons.
            get
            {
                // Each read builds a new instance, so callers may change the result without
                // affecting later reads of Panel.
                return new NativeWindowParameters()
                {
                    WindowStyle = NativeWindowStyle.None,
                    AllowsTransparency = false,
                    ResizeMode = NativeResizeMode.CanResize,
                    StickingEnabled = StickyWindowBehavior.AllowSticking,
                    PluginType = PluginType.Panel,
                    BindingBehaviour = BindingBehaviour.Bindable,
                    WindowDefaultPositionType = NativeWindowDefaultPositionType.CenterScreen,
                    WindowDefaultSizeType = NativeWindowDefaultSizeType.ConstDefaultSize,
                    HeaderVisible = true,
                    ShowInTaskbar = true,
                    AllowActionsButton = true,
                    AllowCloseButton = true,
                    AllowMaximizeButton = true,
                    AllowFullScreenButton = true
                };
            }
        }
    }
}
