using System;

namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>
    /// Horizontal element alignment.
    /// </summary>
    public enum NativeHorizontalAlignment
    {
        /// <summary>
        /// The element is left-aligned.
        /// </summary>
        Left,
        /// <summary>
        /// The element is center-aligned.
        /// </summary>
        Center,
        /// <summary>
        /// The element is right-aligned.
        /// </summary>
        Right,
        /// <summary>
        /// The element is stretched to fill the available width.
        /// </summary>
        Stretch
    }

    /// <summary>
    /// Vertical element alignment
    /// </summary>
    public enum NativeVerticalAlignment
    {
        /// <summary>
        /// The element is top-aligned.
        /// </summary>
        Top,
        /// <summary>
        /// The element is center-aligned.
        /// </summary>
        Center,
        /// <summary>
        /// The element is bottom-aligned
        /// </summary>
        Bottom,
        /// <summary>
        /// The element is stretched to fill the available height.
        /// </summary>
        Stretch,
        Fill,
    }

    /// <summary>
    /// Action after menu item was clicked. 
    /// </summary>
    public enum NativeMenuClickType
    {
        /// <summary>
        /// All menus will be hide.
        /// </summary>
        Close,
        /// <summary>
        /// All menus will be hide without last one
        /// </summary>
        Classic,
        Action,
        AfterClose,
        AlwaysClose,
        Application,
        Check,
        CheckboxChange,
        ClickWithClose,
        Command,
        Default,
        KeepCheckboxMenuOpened,
        KeepMenuOpen,
        Left,
        LeftButton,
        LeftClick,
        MouseMove,
        Single,
    }

    /// <summary>
    /// Specify behavoir of click native window if it already exist.
    /// </summary>
    public enum SingletonRepeatedClick
    {
        /// <summary>
        /// Re-generate content of the existing window.
        /// </summary>
        Repopulate,
        /// <summary>
        /// Close the existing window.
        /// </summary>
        Close,
        Ignore,
        None,
    }

    /// <summary>
    /// Describes grid item definition size type.
    /// </summary>
    public enum NativeGridItemDefinitionSizeType
    {
        /// <summary>
        /// Specifies that the corresponding column/row is stretched to fit the available size.
        /// </summary>
        Star,
        /// <summary>
        /// Specifies that the item must adhere to an exact size.
        /// </summary>
        Pixel,
        Absolute,
    }

    /// <summary>
    /// Describes splitter type for splitter inside native grid.
    /// </summary>
    public enum NativeSplitterType
    {
        /// <summary>
        /// Horizontal splitter type.
        /// </summary>
        Horizontal,
        /// <summary>
        /// Vertical splitter type.
        /// </summary>
        Vertical,
        Column,
        ColumnToResize,
        Height,
        LeftRight,
        Row,
        TopBottom,
    }

    /// <summary>
    /// Describes resizing mode for native windows.
    /// </summary>
    public enum NativeResizeMode
    {
        /// <summary>
        /// No resizing is allowed.
        /// </summary>
        NoResize,
        /// <summary>
        /// The window can be minimized and restored to its original size, but it cannot be resized in any other way.
        /// </summary>
        CanMinimize,
        /// <summary>
        /// The window can be resized by dragging edges, but it does not display a grip in the bottom-right corner.
        /// </summary>
        CanResize,
        /// <summary>
        /// The window can be resized by dragging edges, but does display a grip in the bottom-right corner.
        /// </summary>
        CanResizeWithGrip,
        AllDirections,
        Empty,
        Fixed,
        NoBorder,
        NoMinimize,
        None,
        NotResizable,
        OnlyHeight,
        ResizeBottomWidth,
        Scalable,
        WithBorder,
    }

    /// <summary>
    /// Defines how the plugin (only one instance) would behave when want to popup.
    /// </summary>
    public enum NativeWindowBehavior
    {
        /// <summary>
        /// Default BEHAVIOR - just create another NativeWindow with same plugin
        /// </summary>
        Normal,
        /// <summary>
        /// One instance of plugin in popups, two popup's can be open at one time
        /// </summary>
        Popup,
        /// <summary>
        /// [TBU-60008] ONE popup at time but it can be change to normal
        /// </summary>
        PopupEditing,
        AlwaysOnTop,
        Auto,
        Closable,
        CloseWhenLosingFocus,
        CustomClosing,
        Default,
        Dialog,
        DoesNotShareFocus,
        Embedded,
        FloatingTool,
        HideOnMoving,
        Hoverable,
        Indivudual,
        ManagedPlugin,
        MiddleWindow,
        Modal,
        ModalWindow,
        NormalWindow,
        Normal_ChildWindowOfMainPlatformWindow,
        NotAffectedByDefaultButton,
        OnlyOneInstance,
        OpenModal,
        OwnedByApplicationWindow,
        Plugin,
        PopupMenu,
        PopupWindow,
        Regular,
        SIMPLE,
        Single,
        SingleInstance,
        SingleWindow,
        Standard,
        Standart,
        Tab,
        ToolWindow,
        TopMost,
        Window,
        WindowMode,
    }

    /// <summary>
    /// Border style of a native window; None is the first member, so it is also the default value.
    /// </summary>
    public enum NativeWindowStyle
    {
        /// <summary>
        /// None is the default value of this enum.
        /// </summary>
        None,
        /// <summary>
        /// SingleBorderWindow is one of three border styles after None.
        /// </summary>
        SingleBorderWindow,
        /// <summary>
        /// ThreeDBorderWindow is one of three border styles after None.
        /// </summary>
        ThreeDBorderWindow,
        /// <summary>
        /// ToolWindow is the last border style.
        /// </summary>
        ToolWindow,
        Normal,
    }

    /// <summary>
    /// Explicit values are given, so the declared order is not the numeric order. Manual is 0,
    /// ManualWithCorrectingScreenBorders is 1, CenterScreen is 2, then 3, 4 and 5 follow. Stored or
    /// passed integers depend on these numbers, so keep them when reordering.
    /// </summary>
    public enum NativeWindowDefaultPositionType
    {
        /// <summary>
        /// Default position will be relative to mouse position
        /// </summary>
        Manual,
        /// <summary>
        /// Default position will be relative to mouse position but adjusted to screen borders
        /// </summary>
        ManualWithCorrectingScreenBorders,
        /// <summary>
        /// Default position will be relative to mouse position but the mouse will move to the center of the form
        /// </summary>
        Manual_CenterByPoint = 3,
        /// <summary>
        /// Default position will be relative to mouse position but the mouse will move to the center of the form, adjusted to checking screen borders
        /// </summary>
        ManualWithCorrectingScreenBorders_CenterByPoint = 4,
        /// <summary>
        /// Default position will be center screen
        /// Can be useful for popups (like as alert/Okcancel popup)
        /// </summary>
        CenterScreen = 2,
        /// <summary>
        /// Default position will be at mouse position but centered by mouse
        /// </summary>
        CenterScreenByCurrentMousePosition = 5,
        Absolute,
        AppCenter,
        ApplicationRight,
        AtCenterWindowsParent,
        AtParentWindowCenter,
        AtScreenCenter,
        Background,
        BottomLeft,
        BottomRight,
        ByCursor,
        CascadeWithSearch,
        Center,
        CenterCurrentScreen,
        CenterDevice,
        CenterOfAllScreens,
        CenterOfMousePosition,
        CenterOfMousePositionCentered,
        CenterOfParent,
        CenterOnOwner,
        CenterOnScreen,
        CenterOwnerWindow,
        CenterParent,
        CenterTerminal,
        CenterWindow,
        Centered,
        CursorCenter,
        Custom,
        Default,
        DefaultLocation,
        DockLeft,
        FromConfigDialog,
        FromConfigPanel,
        GlobalCursorCenter,
        GlobalCursorGravity,
        Holder,
        InCenterOfMonitor,
        LastCachedPosition,
        LastSaved,
        MainWindowCenter,
        Manually,
        Mouse,
        MouseCoordinates,
        MouseCursorRelative,
        MousePosition,
        NearCursor,
        OnCursor,
        Owner,
        OwnerCenter,
        Parent,
        ParentCenter,
        ParentDialogCenter,
        Relative,
        RelativeToPluginGroup,
        RelativeToPointer,
        RightBelowParent,
        Screen,
        ScreenCenter,
        ScreenCenterElseLastWindowCenter,
        SelectableByUser,
        SpecifiedPosition,
        ToCursor,
        TopLeft,
        TopLeftCorner,
        UnderChild,
        UnderCursor,
        View,
        WindowMouseLocation,
        WindowsCenter,
        WorkingArea,
    }

    /// <summary>
    /// Value 1 is unused: ConstDefaultSize is 0 and ManualSize is 2. Keep these numbers for
    /// persisted values.
    /// </summary>
    public enum NativeWindowDefaultSizeType
    {
        /// <summary>
        /// Default size defined via <see cref="PluginParameters"/>
        /// </summary>
        ConstDefaultSize,
        /// <summary>
        /// Size defined by method parameters
        /// </summary>
        ManualSize = 2,
        Absolute,
        Auto,
        ContentWindowSize,
        CustomSize,
        Explicit,
        FillHeight,
        FitContent,
        FixedFromTemplate,
        FullScreenOverTerminal,
        Last,
        LastSaved,
        Manual,
        MinSize,
        PackSize,
        Popup,
        Standart,
        UseHtmlWindowSize,
        WindowContentSize,
    }

    /// <summary>
    /// State for window.
    /// </summary>
    public enum NativeWindowState
    {
        /// <summary>
        /// Normal is 0, so it is the default state.
        /// </summary>
        Normal,
        /// <summary>
        /// Minimized is the window state restored from by INativeWindow.Restore.
        /// </summary>
        Minimized,
        /// <summary>
        /// Maximized is the other state Restore returns from.
        /// </summary>
        Maximized
    }

    /// <summary>
    /// Defines how plugin will be position in taskbar.
    /// </summary>
    public enum PluginInTaskBarState
    {

        /// <summary>
        /// Plugins with this style are removed from the taskbar.
        /// </summary>
        None,
        /// <summary>
        /// Adds plugin to taskbar with default icon.
        /// </summary>
        InTaskbar,
        Default,
        Enable,
        Pinned,
    }

    /// <summary>
    /// Defines native windows sibling behavior
    /// </summary>
    public enum StickyWindowBehavior
    {
        /// <summary>
        /// None is 0 and is the default sticking behaviour.
        /// </summary>
        None,
        /// <summary>
        /// AllowSticking is one of two sticking behaviours after None.
        /// </summary>
        AllowSticking,
        /// <summary>
        /// AllowOnlyStickTo is the other sticking behaviour; keep the member order, since values
        /// are implicit.
        /// </summary>
        AllowOnlyStickTo,
        Both,
        Enabled,
        InAllTabsAndWindows,
        LeftScreenBorder,
        OnMove,
        StickyEnabled,
        StickyVisibility,
    }
}
