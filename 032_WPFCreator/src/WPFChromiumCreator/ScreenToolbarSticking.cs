/*
 * Snaps a window being dragged to the top-left of the working area of the screen under the mouse
 * and stretches it to that area's full width, keeping its height.
 */
using WPFCreator;
using WPFCreator.WinAPI;

namespace WPFChromiumCreator;

internal sealed class ScreenToolbarSticking : StickingStrategiesBase
{
    public ScreenToolbarSticking(MitanoWPFWindow window) : base(window)
    { }
    
    protected override RECT ProcessWMMoveRectangle(RECT rectangle, out bool handled)
    {
        var position = WPFMouse.GetMousePosition();
        var result = new RECT(rectangle);
        var allScreens = WPFScreen.Instance.AllScreens;

        for (int i = 0; i < allScreens.Length; i++)
        {
            if (allScreens[i].Bounds.Contains(position.X, position.Y))
            {
                result = OffsetRectX(result, allScreens[i].WorkingArea.X);
                result = OffsetRectY(result, allScreens[i].WorkingArea.Y);
                result = SetWidth(result, allScreens[i].WorkingArea.Width);
                break;
            }
        }

        // When the mouse is over no screen, or the window already has that position and width, the
        // proposed rectangle passes through unhandled.
        if (result == rectangle)
        {
            handled = false;
            return rectangle;
        }

        handled = true;
        return result;
    }
}
