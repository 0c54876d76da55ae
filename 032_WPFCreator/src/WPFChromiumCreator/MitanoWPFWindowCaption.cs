/*
 * Hooks the window's message loop once its native handle exists and turns non-client mouse
 * messages into caption-button events. Each message's screen point is converted to window
 * coordinates and passed to HitTest, which maps a point in the top 30 units to a button by fixed
 * offsets from the left or right edge. A press on a button raises OnButtonClick and marks the
 * message handled; a press elsewhere raises Moving, whose Cancel flag can block default handling.
 * Hover goes through HoveredButton, and setting Visible to false makes the hook ignore every
 * message.
 */
using System;
using System.Windows;
using System.Windows.Interop;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using WPFCreator.WinAPI;

namespace WPFChromiumCreator;

internal sealed class MitanoWPFWindowCaption : IDisposable
{
    /// <summary>
    /// Right-side offsets are measured from the window's actual width. With width 800, close spans
    /// 774 to 792, maximize 754 to 772, minimize 734 to 752 and full screen 714 to 732, each
    /// BUTTON_WIDTH wide; actions spans 8 to 26 from the left.
    /// </summary>
    private const int CAPTION_HEIGHT = 30;
    private const int BUTTON_WIDTH = 18;
    private const int ACTION_BUTTON_X = 8;
    private const int FULLSCREEN_BUTTON_X_FROM_RIGHT = 86;
    private const int MINIMIZE_BUTTON_X_FROM_RIGHT = 66;
    private const int MAXIMIZE_BUTTON_X_FROM_RIGHT = 46;
    private const int CLOSE_BUTTON_X_FROM_RIGHT = 26;

    public bool AllowActionsButton;
    public bool AllowCloseButton;
    public bool AllowMaximizeButton;
    public bool AllowMinimizeButton;
    public bool AllowFullScreenButton;
    /// <summary>
    /// Extra leftward shift of the close button's hit area, in window units; zero unless a caller
    /// sets it.
    /// </summary>
    public int CloseOffsetX;

    private NativeWindowCaptionButtonType hoveredButton;
    private readonly MitanoWPFWindow window;

    public bool Visible { get; set; }

    public string Caption { get; set; }

    public event Action<MitanoWPFWindowCaption, NativeWindowCaptionButtonType> OnButtonClick;
    public event Action<MitanoWPFWindowCaption, NativeWindowCaptionButtonType> OnHoverButtonChanged;
    public event Action<NativeMovingCancelEventArgs> Moving;

    /// <summary>
    /// Raises OnHoverButtonChanged only when the value actually changes, so repeated mouse moves
    /// over the same button fire no event.
    /// </summary>
    public NativeWindowCaptionButtonType HoveredButton
    {
        get => this.hoveredButton;
        set
        {
            if (this.hoveredButton != value)
            {
                this.hoveredButton = value;
                this.OnHoverButtonChanged?.Invoke(this, this.hoveredButton);
            }
        }
    }

    /// <summary>
    /// Expects pp1 in window coordinates. Buttons are tested in a fixed order and the first match
    /// wins; while the window is Locked, close, maximize and minimize never match.
    /// </summary>
    internal NativeWindowCaptionButtonType HitTest(Point pp1)
    {
        // Only points with Y up to the caption height can hit a button.
        if (pp1.Y > CAPTION_HEIGHT)
        {
            return NativeWindowCaptionButtonType.None;
        }

        int actualWidth = (int)this.window.ActualWidth;
        if (this.AllowActionsButton && pp1.X >= ACTION_BUTTON_X &&
            pp1.X < (ACTION_BUTTON_X + BUTTON_WIDTH))
        {
            return NativeWindowCaptionButtonType.Actions;
        }
        if (this.AllowCloseButton && !this.window.Locked && pp1.X >= (actualWidth - CLOSE_BUTTON_X_FROM_RIGHT - this.CloseOffsetX) &&
            pp1.X < (actualWidth - CLOSE_BUTTON_X_FROM_RIGHT - this.CloseOffsetX + BUTTON_WIDTH))
        {
            return NativeWindowCaptionButtonType.Close;
        }
        if (this.AllowMaximizeButton && !this.window.Locked && pp1.X >= (actualWidth - MAXIMIZE_BUTTON_X_FROM_RIGHT) &&
            pp1.X < (actualWidth - MAXIMIZE_BUTTON_X_FROM_RIGHT + BUTTON_WIDTH))
        {
            return NativeWindowCaptionButtonType.Maximize;
        }
        if (this.AllowMinimizeButton && !this.window.Locked && pp1.X >= (actualWidth - MINIMIZE_BUTTON_X_FROM_RIGHT) &&
            pp1.X < (actualWidth - MINIMIZE_BUTTON_X_FROM_RIGHT + BUTTON_WIDTH))
        {
            return NativeWindowCaptionButtonType.Minimize;
        }
        if (this.AllowFullScreenButton)
        {
            if (!this.window.Locked && pp1.X >= (actualWidth - FULLSCREEN_BUTTON_X_FROM_RIGHT) &&
                pp1.X < (actualWidth - FULLSCREEN_BUTTON_X_FROM_RIGHT + BUTTON_WIDTH))
            {
                return NativeWindowCaptionButtonType.FullScreen;
            }
            if (pp1.X >= (actualWidth - CLOSE_BUTTON_X_FROM_RIGHT - this.CloseOffsetX) &&
                pp1.X < (actualWidth - CLOSE_BUTTON_X_FROM_RIGHT - this.CloseOffsetX + BUTTON_WIDTH))
            {
                return NativeWindowCaptionButtonType.FullScreen;
            }
        }

        return NativeWindowCaptionButtonType.None;
    }

    /// <summary>
    /// All buttons start enabled. The message hook is installed from SourceInitialized, so it is
    /// only attached if this object exists before the window's handle is created.
    /// </summary>
    public MitanoWPFWindowCaption(MitanoWPFWindow window)
    {
        this.Visible = true;
        this.AllowActionsButton = true;
        this.AllowCloseButton = true;
        this.AllowMaximizeButton = true;
        this.AllowMinimizeButton = true;
        this.AllowFullScreenButton = true;
        this.hoveredButton = NativeWindowCaptionButtonType.None;
        this.window = window;
        this.window.SourceInitialized += this.Window_SourceInitialized;
        this.Initialize();
    }

    private void Window_SourceInitialized(object sender, EventArgs e)
    {
        // The handle only exists once the source is initialized, which is why the hook is added
        // here rather than in the constructor.
        var hwnd = (IntPtr)new WindowInteropHelper(this.window).Handle;
        HwndSource.FromHwnd(hwnd).AddHook(this.WndProc);
    }

    private IntPtr WndProc(IntPtr hwnd, int msg, IntPtr wParam, IntPtr lParam, ref bool handled)
    {
        // Returning without setting handled lets every message fall through to normal processing
        // while the caption is hidden.
        if (!this.Visible)
        {
            return IntPtr.Zero;
        }

        switch (msg)
        {
            case WindowMessages.WM_NCLBUTTONDOWN:
                if (!this.window.IsFocused)
                {
                    _ = this.window.Focus();
                }
                // lParam packs screen x in the low word and y in the high word; casting each to
                // short keeps negative coordinates from monitors left of or above the primary one.
                var pp1 = this.window.PointFromScreen(new Point((short)Bit.LoWord((int)lParam), (short)Bit.HiWord((int)lParam)));
                var but = this.HitTest(pp1);
                if (but != NativeWindowCaptionButtonType.None)
                {
                    this.OnButtonClick?.Invoke(this, but);
                    // Marking the press handled keeps WPF from passing it on for default caption
                    // processing.
                    handled = true;
                }
                else
                {
                    // With no Moving subscriber, or when Cancel stays false, the press stays
                    // unhandled and default caption handling proceeds.
                    if (this.Moving != null)
                    {
                        NativeMovingCancelEventArgs args = new NativeMovingCancelEventArgs();
                        this.Moving(args);
                        if (args.Cancel)
                        {
                            handled = true;
                        }
                    }
                }
                break;
            case WindowMessages.WM_NCMOUSEMOVE:
                var pp2 = this.window.PointFromScreen(new Point((short)Bit.LoWord((int)lParam), (short)Bit.HiWord((int)lParam)));
                var button = this.HitTest(pp2);
                if (button != this.HoveredButton)
                {
                    this.HoveredButton = button;
                }
                break;
            case WindowMessages.WM_NCMOUSELEAVE:
                // Leaving the non-client area clears the hover so subscribers see it end.
                this.HoveredButton = NativeWindowCaptionButtonType.None;
                break;
            case WindowMessages.WM_NCLBUTTONDBLCLK:
                if (this.AllowActionsButton)
                {
                    var pp3 = this.window.PointFromScreen(new Point((short)Bit.LoWord((int)lParam), (short)Bit.HiWord((int)lParam)));
                    var but2 = this.HitTest(pp3);
                    // A double-click on empty caption space or on the actions button counts as an
                    // actions click.
                    if (but2 == NativeWindowCaptionButtonType.None || but2 == NativeWindowCaptionButtonType.Actions)
                    {
                        this.OnButtonClick?.Invoke(this, NativeWindowCaptionButtonType.Actions);
                    }
                }
                // Handled is set even when the actions button is disabled, so a caption
                // double-click never reaches default processing.
                handled = true;
                break;
        }
        return IntPtr.Zero;
    }

    private void Initialize()
    { }

    public void Dispose()
    {
        if (this.window != null)
        {
            this.window.SourceInitialized -= this.Window_SourceInitialized;
        }
    }
}
