using System;
using System.Drawing;
using System.IO;
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>
    /// This interface is provide access to native control in window.
    /// </summary>
    public interface INativeWindow : INativeDispatcher, INativeControl, IDisposable, IThemeChanged
    {
        /// <summary>
        /// This method is show native window in plugin graphic layer.
        /// </summary>
        /// <param name="owner">Plugin owner. Show with owner. Optional parameter.</param>
        /// <param name="noActivation">Determines whether the window need activate when showing.</param>
        void Show(IPlugin owner = null, bool noActivation = false);

        /// <summary>
        /// Shows the window modally. Unlike Show, it takes no owner or activation arguments.
        /// </summary>
        void ShowModal();

        /// <summary>
        /// Close window.
        /// </summary>
        void Close(PluginClosingContext context = PluginClosingContext.Unknown);

        /// <summary>
        /// Hide window.
        /// </summary>
        void Hide();

        /// <summary>
        /// Properties of window for locking resizing.
        /// </summary>
        bool Locked { get; set; }

        /// <summary>
        /// Minimal width of window.
        /// </summary>
        int MinWidth { get; set; }

        /// <summary>
        /// Minimal height of window.
        /// </summary>
        int MinHeight { get; set; }

        /// <summary>
        /// Disable resizing from width side. Resizing will enable from height..
        /// </summary>
        bool DisableWidthResizing { get; set; }

        /// <summary>
        /// Title text of the window.
        /// </summary>
        string Text { get; set; }

        /// <summary>
        /// Defines visibility of the window.
        /// </summary>
        bool IsVisibleNative { get; }

        /// <summary>
        /// Window displayed. Was shown and not hiding.
        /// </summary>
        bool IsDisplayed { get; }

        /// <summary>
        /// This property is determine what window is initialized.
        /// </summary>
        bool WindowIsInitialized { get; }

        /// <summary>
        /// Determine window is topmost.
        /// </summary>
        bool TopMostNative { get; set; }

        /// <summary>
        /// Determine window is shown in the taskbar.
        /// </summary>
        bool ShowInTaskbarNative { get; set; }

        /// <summary>
        /// This property is determine current window state.
        /// </summary>
        NativeWindowState WindowState { get; set; }

        /// <summary>
        /// Owner window of this window.
        /// </summary>
        INativeWindow OwnerNative { get; set; }

        /// <summary>
        /// This event is raised when a key is pressed in the window.
        /// </summary>
        event Action<NativeKeyEventArgs> NativeKeyDown;

        /// <summary>
        /// This event is raised when a key is released in the window.
        /// </summary>
        event Action<NativeKeyEventArgs> NativeKeyUp;

        /// <summary>
        /// This event is raised when the size of the window is changed.
        /// </summary>
        event Action<Size> Resize;

        /// <summary>
        /// This event is raised when the window is loaded.
        /// </summary>
        event Action WindowLoadedNative;

        /// <summary>
        /// Native window is close.
        /// </summary>
        event Action ClosedNative;

        /// <summary>
        /// This event is raised when window is about to close.
        /// </summary>
        event Action<NativeCancelEventArgs> ClosingNative;

        /// <summary>
        /// This event is raised when window is about to hide.
        /// </summary>
        event Action<NativeCancelEventArgs> HidingNative;

        /// <summary>
        /// Native window is moving.
        /// </summary>
        event Action<NativeMovingCancelEventArgs> Moving;

        /// <summary>
        /// This event is raised when the location of the window is changed.
        /// </summary>
        event Action<INativeWindow> LocationChangedNative;

        /// <summary>
        /// This event is raised when the visibility of the window is changed.
        /// </summary>
        event Action<INativeWindow> VisibleChangedNative;

        /// <summary>
        /// This event is raised when the window gets focus.
        /// </summary>
        event Action ActivatedNative;

        /// <summary>
        /// This event is raised when the window loses focus.
        /// </summary>
        event Action<INativeWindow> DeactivatedNative;

        /// <summary>
        /// Window was minimized/maximized.
        /// </summary>
        event Action WindowStateChanged;

        /// <summary>
        /// This event is raised when the action button of the window is clicked.
        /// </summary>
        event Action OnActionButtonClick;

        /// <summary>
        /// This event is raised when the full screen button of the window is clicked.
        /// </summary>
        event Action OnFullScreenButtonClick;

        /// <summary>
        /// This event is raised when the hovered caption button is changed.
        /// </summary>
        event Action<NativeWindowCaptionButtonType> OnCaptionButtonHoveredChanged;

        /// <summary>
        /// This event is raised when the window starts moving.
        /// </summary>
        event Action<INativeWindow> StartMovingWindow;

        /// <summary>
        /// This event is raised when the window ends moving.
        /// </summary>
        event Action<INativeWindow> EndMovingWindow;

        /// <summary>
        /// Restore window from minimized/maximized state
        /// </summary>
        void Restore();

        /// <summary>
        /// Returns current bounds on screen device.
        /// </summary>
        Rectangle RestoreBoundsNative { get; set; }

        /// <summary>
        /// This method is provides access to native mouse input.
        /// </summary>
        INativeMouse Mouse { get; }
       
        /// <summary>
        /// This method is provides access to native keyboard input.
        /// </summary>
        INativeKeyboard KeyBoard { get; }

        /// <summary>
        /// Method for working with modal window restrictions (<see cref="NativeWindowParameters.Modal"/>).
        /// </summary>
        /// <remarks>
        /// Based on https://docs.microsoft.com/en-us/windows/win32/shell/desktops#creating-and-managing-desktops .</remarks>
        /// <returns>GUID used at <c>CreateDesktop</c>. <see cref="Guid.Empty"/> if window was not opened in desktop mode.</returns>
        Guid GetWindowDesktopId();

        /// <summary>
        /// Starts standard system window moving.
        /// xOffset and yOffset will set the mouse position to offseted value relative to window.
        /// </summary>
        /// <param name="offsetFromMousePosition">Result point after window moving.</param>
        void StartMoving(Point? offsetFromMousePosition = null);

        /// <summary>
        /// Starts dragging of the data objects.
        /// </summary>
        /// <param name="data">Objects for dragging.</param>
        void DoDragDrop(object[] data);

        /// <summary>
        /// Converts the string typed in the current input language to English layout.
        /// </summary>
        /// <param name="originalString">String for converting.</param>
        string ConvertInputLanguageToEn(string originalString);

        /// <summary>
        /// This event is raised when data is dropped on the window.
        /// </summary>
        event Action<NativeDragEventArgs> OnDropNative;

        /// <summary>
        /// This event is raised when data is dragged over the window.
        /// </summary>
        event Action<NativeDragEventArgs> OnDragOverNative;

        /// <summary>
        /// Background color of the window.
        /// </summary>
        Color BackColor { get; set; }

        /// <summary>
        /// External border color of the window.
        /// </summary>
        Color BorderExternalColor { get; set; }

        /// <summary>
        /// External border color of the window when it is focused.
        /// </summary>
        Color BorderExternalFocusedColor { get; set; }

        /// <summary>
        /// Internal border color of the window.
        /// </summary>
        Color BorderInternalColor { get; set; }

        /// <summary>
        /// Creates rendering control with specified name.
        /// </summary>
        /// <param name="name">Name of the control.</param>
        IRenderingNativeControl CreateRenderingControl(string name);

        /// <summary>
        /// Creates HTML control with specified name.
        /// </summary>
        /// <param name="name">Name of the control.</param>
        IHTMLNativeControl CreateHTMLControl(string name);

        /// <summary>
        /// Creates splitter control of specified type.
        /// </summary>
        /// <param name="slitterType">Type of the splitter.</param>
        INativeControl CreateSplitterControl(NativeSplitterType slitterType);

        /// <summary>
        /// Browser control of the window.
        /// </summary>
        IHTMLNativeControl Browser { get; }

        /// <summary>
        /// Returns class for selecting monitors available on device.
        /// </summary>
        INativeScreens Screen { get; }

        /// <summary>
        /// Sets icon of the window from stream.
        /// </summary>
        Stream IconStream { set; }

        /// <summary>
        /// Brings the window to front.
        /// </summary>
        void BringToFront();

        /// <summary>
        /// Rebuilds grid structure of the window with specified definition.
        /// </summary>
        /// <param name="gridDefinition">Grid definition.</param>
        void ReinitializeGridStructure(NativeGridDefinition gridDefinition);

        /// <summary>
        /// Returns grid structure of the window.
        /// </summary>
        NativeGridDefinition GetGridStructure();

        /// <summary>
        /// Returns width of the grid column by index.
        /// </summary>
        /// <param name="columnIndex">Index of the column.</param>
        double GetColumnWidthByIndex(int columnIndex);

        /// <summary>
        /// Provides access to clipboard.
        /// </summary>
        IClipboardManager ClipboardManager { get; }

        /// <summary>
        /// Determines whether the window is closed by the second click.
        /// </summary>
        bool CloseWindowBySecondClick { get; set; }
    }
}
