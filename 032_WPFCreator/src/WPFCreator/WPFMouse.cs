/*
 * Reports mouse state to the platform, taking the cursor position from the Win32 GetCursorPos call
 * in screen coordinates and the button state from WPF's Mouse class, through one lazily created
 * shared instance.
 */
using System.Drawing;

using TradingPlatform.BusinessLayer.Native;
using TradingPlatform.PresentationLayer.Plugins;

using WPFCreator.WinAPI;

using Key = System.Windows.Input.Key;
using Mouse = System.Windows.Input.Mouse;

namespace WPFCreator;

internal sealed class WPFMouse : INativeMouse
{
    private static WPFMouse instance;
    public static WPFMouse Instance
    {
        get
        {
            instance ??= new WPFMouse();

            return instance;
        }
    }

    public Point Position => GetMousePosition();

    public NativeMouseButtons Buttons
    {
        // Only one button is reported, checked in the order left, right, middle, so holding left
        // and right together returns Left, and no pressed button returns the enum's default value.
        get
        {
            if (Mouse.LeftButton == System.Windows.Input.MouseButtonState.Pressed)
            {
                return NativeMouseButtons.Left;
            }
            else if (Mouse.RightButton == System.Windows.Input.MouseButtonState.Pressed)
            {
                return NativeMouseButtons.Right;
            }
            else if (Mouse.MiddleButton == System.Windows.Input.MouseButtonState.Pressed)
            {
                return NativeMouseButtons.Middle;
            }
            else
                return default;
        }
    }

    /// <summary>
    /// Static, so callers can read the position without going through Instance; the Position
    /// property calls it on every read.
    /// </summary>
    public static Point GetMousePosition()
    {
        var p = new Win32Point();

        WinAPI.WinAPI.GetCursorPos(ref p);
        return new Point(p.X, p.Y);
    }
}
