/*
 * Snaps a window's edges to nearby targets while it is dragged or resized: other registered
 * windows, every screen's working area, and the control panel window. All instances share one
 * static list of windows, filled as each sticking object is constructed and pruned when a window
 * closes. A drag is only altered between the window's StartMovingWindow and EndMovingWindow events
 * and not while Ctrl is held; the wanted position is the current mouse position minus the offset
 * captured at drag start. Each axis snaps independently to the first target edge within DELTA, and
 * a snapped position whose top-left lands on no screen's working area is dropped.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows;
using System.Windows.Input;
using TradingPlatform.PresentationLayer.Plugins;
using WPFCreator;
using WPFCreator.WinAPI;
using Point = System.Drawing.Point;

namespace WPFChromiumCreator;

internal sealed class WPFWindowSticking : StickingStrategiesBase
{
    /// <summary>
    /// Snap distance for both axes: an edge within 20 units of a target edge, inclusive, is pulled
    /// onto it.
    /// </summary>
    private const int DELTA = 20;

    /// <summary>
    /// Shared by every instance so each window sees the others as snap targets; entries are added
    /// once per window and removed on Closed.
    /// </summary>
    private static readonly List<MitanoWPFWindow> allWindows;
    /// <summary>
    /// Set by StartMovingWindow and cleared by EndMovingWindow; WM_MOVING rectangles are only
    /// altered while it is true.
    /// </summary>
    private bool needProcessMoving;
    /// <summary>
    /// Mouse position minus the window's Left/Top at drag start, so mouse minus offset gives where
    /// the window's top-left should be.
    /// </summary>
    private Point offset;

    static WPFWindowSticking()
    {
        allWindows = [];
    }

    public WPFWindowSticking(MitanoWPFWindow window) : base(window)
    {
        this.window.StartMovingWindow += this.Window_StartMovingWindow;
        this.window.EndMovingWindow += this.Window_EndMovingWindow;
        this.window.Closed += this.Window_Closed;

        // The Contains check keeps a window from being listed twice when more than one sticking
        // object is created for it.
        if (!allWindows.Contains(this.window))
        {
            allWindows.Add(this.window);
        }
    }

    private void Window_EndMovingWindow(INativeWindow obj)
    {
        this.needProcessMoving = false;
    }

    private void Window_Closed(object sender, EventArgs e)
    {
        _ = allWindows.Remove(this.window);
    }

    private void Window_StartMovingWindow(INativeWindow obj)
    {
        // Maximized or minimized windows never start snapping.
        if (this.window.WindowState != WindowState.Normal)
        {
            return;
        }

        this.needProcessMoving = true;

        var startMouse = WPFMouse.GetMousePosition();
        this.offset.X = (int)(startMouse.X - this.window.Left);
        this.offset.Y = (int)(startMouse.Y - this.window.Top);
    }

    protected override WPFCreator.WinAPI.RECT ProcessWMMoveRectangle(WPFCreator.WinAPI.RECT rectangle, out bool handled)
    {
        if (!this.needProcessMoving)
        {
            return base.ProcessWMMoveRectangle(rectangle, out handled);
        }

        // Holding either Ctrl key lets the window move freely without snapping.
        if (Keyboard.IsKeyDown(Key.LeftCtrl) || Keyboard.IsKeyDown(Key.RightCtrl))
        {
            return base.ProcessWMMoveRectangle(rectangle, out handled);
        }

        // An offset of exactly (0, 0) counts as not yet captured and is measured again here.
        if (this.offset.IsEmpty)
        {
            if (this.window.WindowState != WindowState.Normal)
            {
                return base.ProcessWMMoveRectangle(rectangle, out handled);
            }
            var startMouse = WPFMouse.GetMousePosition();
            this.offset.X = (int)(startMouse.X - this.window.Left);
            this.offset.Y = (int)(startMouse.Y - this.window.Top);
        }


        // The wanted rectangle is rebuilt from the mouse, keeping the proposed width and height:
        // mouse (500, 300), offset (40, 10) and a 300 by 200 window give left 460, top 290, right
        // 760, bottom 490.
        RECT result = new RECT(rectangle);
        Point mousePos = WPFMouse.GetMousePosition();
        RECT newRect = new(mousePos.X - this.offset.X, mousePos.Y - this.offset.Y, 0, 0);
        newRect.right = newRect.left + (rectangle.right - rectangle.left);
        newRect.bottom = newRect.top + (rectangle.bottom - rectangle.top);

        // int.MinValue marks an axis as not yet snapped; once set it is never overwritten, so the
        // earliest matching target wins.
        int newLeft = int.MinValue;
        int newTop = int.MinValue;

        // Order matters here: other windows are tried before screens, and the control panel window
        // last.
        List<IStickingSource> resources = this.GetStickingResources();

        for (int i = 0; i < resources.Count; i++)
        {
            int leftOfRecordRect = resources[i].Rectangle.Left;
            // For each target the window's left edge is tried against the target's left and right
            // edges, then its right edge against both, shifting by the window width. Example: left
            // 1012, width 300, target spanning 0 to 1024 gives |1024 − 1012| = 12, so newLeft is
            // 1024 and the window sits against the target's right edge.
            if (newLeft == int.MinValue && Math.Abs(leftOfRecordRect - newRect.left) <= DELTA)
            {
                newLeft = leftOfRecordRect;
            }
            int rightOfRecordRect = resources[i].Rectangle.Left + resources[i].Rectangle.Width;
            if (newLeft == int.MinValue && Math.Abs(rightOfRecordRect - newRect.left) <= DELTA)
            {
                newLeft = rightOfRecordRect;
            }

            if (newLeft == int.MinValue && Math.Abs(leftOfRecordRect - newRect.right) <= DELTA)
            {
                newLeft = leftOfRecordRect - newRect.Width;
            }
            if (newLeft == int.MinValue && Math.Abs(rightOfRecordRect - newRect.right) <= DELTA)
            {
                newLeft = rightOfRecordRect - newRect.Width;
            }

            // Vertical edges follow the same four checks using top and bottom.
            int topOfRecordRect = resources[i].Rectangle.Top;
            if (newTop == int.MinValue && Math.Abs(topOfRecordRect - newRect.top) <= DELTA)
            {
                newTop = topOfRecordRect;
            }
            int bottomOfRecordRect = resources[i].Rectangle.Top + resources[i].Rectangle.Height;
            if (newTop == int.MinValue && Math.Abs(bottomOfRecordRect - newRect.top) <= DELTA)
            {
                newTop = bottomOfRecordRect;
            }

            if (newTop == int.MinValue && Math.Abs(topOfRecordRect - newRect.bottom) <= DELTA)
            {
                newTop = topOfRecordRect - newRect.Height;
            }
            if (newTop == int.MinValue && Math.Abs(bottomOfRecordRect - newRect.bottom) <= DELTA)
            {
                newTop = bottomOfRecordRect - newRect.Height;
            }

            // Stop scanning once both axes have snapped.
            if (newLeft != int.MinValue && newTop != int.MinValue)
            {
                break;
            }
        }

        // If the snapped top-left lies on no screen's working area, result falls back to the
        // proposed rectangle.
        if (newLeft != int.MinValue)
        {
            result = OffsetRectX(result, newLeft);
            if (!this.CheckNewPosition(result))
            {
                result = rectangle;
            }
        }
        else
        {
            // Without a horizontal snap the window still follows the mouse-derived left rather
            // than the system's proposal.
            if (result.left != newRect.left)
            {
                result = OffsetRectX(result, newRect.left);
            }
        }

        if (newTop != int.MinValue)
        {
            // A failed check here resets result to the proposed rectangle, which also replaces any
            // horizontal change made above.
            result = OffsetRectY(result, newTop);
            if (!this.CheckNewPosition(result))
            {
                result = rectangle;
            }
        }
        else
        {
            if (result.top != newRect.top)
            {
                result = OffsetRectY(result, newRect.top);
            }
        }

        // Only a changed rectangle is reported handled, so the base writes it back to lParam.
        if (result != rectangle)
        {
            handled = true;
            return result;
        }

        handled = false;
        return rectangle;
    }

    /// <summary>
    /// sizingType is the WM_SIZING wParam; a corner value moves one vertical and one horizontal
    /// edge. newRight holds the snapped x for whichever vertical edge is dragged and newBottom the
    /// snapped y for whichever horizontal edge is dragged, each from the first target edge within
    /// DELTA. Example: right border at 1010 and a target starting at 1024 give |1024 − 1010| = 14,
    /// so the right edge becomes 1024.
    /// </summary>
    protected override WPFCreator.WinAPI.RECT ProcessWMSizeRectangle(WPFCreator.WinAPI.RECT rectangle, int sizingType, out bool handled)
    {
        int newRight = int.MinValue;
        int newBottom = int.MinValue;
        handled = false;
        var resources = this.GetStickingResources();

        for (int i = 0; i < resources.Count; i++)
        {
            if (IsRightBorderSizing(sizingType))
            {
                int leftOfRecordRect = resources[i].Rectangle.Left;
                if (newRight == int.MinValue && Math.Abs(leftOfRecordRect - rectangle.right) <= DELTA)
                {
                    newRight = leftOfRecordRect;
                }
                int rightOfRecordRect = resources[i].Rectangle.Left + resources[i].Rectangle.Width;
                if (newRight == int.MinValue && Math.Abs(rightOfRecordRect - rectangle.right) <= DELTA)
                {
                    newRight = rightOfRecordRect;
                }
            }


            if (IsLeftBorderSizing(sizingType))
            {
                int leftOfRecordRect = resources[i].Rectangle.Left;
                if (newRight == int.MinValue && Math.Abs(leftOfRecordRect - rectangle.left) <= DELTA)
                {
                    newRight = leftOfRecordRect;
                }
                int rightOfRecordRect = resources[i].Rectangle.Left + resources[i].Rectangle.Width;
                if (newRight == int.MinValue && Math.Abs(rightOfRecordRect - rectangle.left) <= DELTA)
                {
                    newRight = rightOfRecordRect;
                }
            }

            if (IsBottomBorderSizing(sizingType))
            {
                int topOfRecordRect = resources[i].Rectangle.Top;
                if (newBottom == int.MinValue && Math.Abs(topOfRecordRect - rectangle.bottom) <= DELTA)
                {
                    newBottom = topOfRecordRect;
                }
                int bottomOfRecordRect = resources[i].Rectangle.Top + resources[i].Rectangle.Height;
                if (newBottom == int.MinValue && Math.Abs(bottomOfRecordRect - rectangle.bottom) <= DELTA)
                {
                    newBottom = bottomOfRecordRect;
                }
            }

            if (IsTopBorderSizing(sizingType))
            {
                int topOfRecordRect = resources[i].Rectangle.Top;
                if (newBottom == int.MinValue && Math.Abs(topOfRecordRect - rectangle.top) <= DELTA)
                {
                    newBottom = topOfRecordRect;
                }
                int bottomOfRecordRect = resources[i].Rectangle.Top + resources[i].Rectangle.Height;
                if (newBottom == int.MinValue && Math.Abs(bottomOfRecordRect - rectangle.top) <= DELTA)
                {
                    newBottom = bottomOfRecordRect;
                }
            }

            // Stop once both axes have a value.
            if (newRight != int.MinValue && newBottom != int.MinValue)
            {
                break;
            }
        }

        // The left and right checks match disjoint WMSZ values, so only the dragged edge receives
        // the snapped coordinate.
        if (newRight != int.MinValue)
        {
            if (IsLeftBorderSizing(sizingType))
            {
                rectangle.left = newRight;
            }
            else if (IsRightBorderSizing(sizingType))
            {
                rectangle.right = newRight;
            }

            handled = true;
        }

        if (newBottom != int.MinValue)
        {
            if (IsBottomBorderSizing(sizingType))
            {
                rectangle.bottom = newBottom;
            }
            else if (IsTopBorderSizing(sizingType))
            {
                rectangle.top = newBottom;
            }

            handled = true;
        }

        return rectangle;
    }

    /// <summary>
    /// Accepts the rectangle when its top-left corner lies inside any screen's working area; the
    /// rest may extend off-screen.
    /// </summary>
    private bool CheckNewPosition(RECT resultRect)
    {
        Rectangle newRect = new(resultRect.left, resultRect.top, resultRect.right - resultRect.left, resultRect.bottom - resultRect.top);
        NativeScreen[] allScreens = WPFScreen.Instance.AllScreens;

        for (int i = 0; i < allScreens.Length; i++)
        {
            if (allScreens[i].WorkingArea.Contains(newRect.Location))
            {
                return true;
            }
        }

        return false;
    }

    /// <summary>
    /// Builds snap targets in priority order: visible, non-child windows from the shared list, each
    /// screen's working area, then the control panel window. The window itself is skipped so it
    /// never snaps to its own edges.
    /// </summary>
    private List<IStickingSource> GetStickingResources()
    {
        List<IStickingSource> result = [];
        for (int i = 0; i < allWindows.Count; i++)
        {
            if (allWindows[i] == this.window || allWindows[i].ChildMode || !allWindows[i].IsVisibleNative)
            {
                continue;
            }
            result.Add(new StickingSourceWindow { Window = allWindows[i] });
        }
        NativeScreen[] allScreens = WPFScreen.Instance.AllScreens;
        for (int i = 0; i < allScreens.Length; i++)
        {
            result.Add(new StickingSourceScreen { Screen = allScreens[i] });
        }

        result.Add(new StickingSourceWindow { Window = MitanoWPFWindow.ControlPanelWindow });

        return result;
    }

    /// <summary>
    /// Classifies the WM_SIZING wParam; each of the four helpers matches one side and the two
    /// corners that include that edge.
    /// </summary>
    private static bool IsLeftBorderSizing(int sizingType)
    {
        switch (sizingType)
        {
            case Orientation.WMSZ_LEFT:
            case Orientation.WMSZ_TOPLEFT:
            case Orientation.WMSZ_BOTTOMLEFT:
                return true;

            default:
                return false;
        }
    }

    private static bool IsRightBorderSizing(int sizingType)
    {
        switch (sizingType)
        {
            case Orientation.WMSZ_RIGHT:
            case Orientation.WMSZ_BOTTOMRIGHT:
            case Orientation.WMSZ_TOPRIGHT:
                return true;

            default:
                return false;
        }
    }

    private static bool IsTopBorderSizing(int sizingType)
    {
        switch (sizingType)
        {
            case Orientation.WMSZ_TOP:
            case Orientation.WMSZ_TOPLEFT:
            case Orientation.WMSZ_TOPRIGHT:
                return true;

            default:
                return false;
        }
    }

    private static bool IsBottomBorderSizing(int sizingType)
    {
        switch (sizingType)
        {
            case Orientation.WMSZ_BOTTOM:
            case Orientation.WMSZ_BOTTOMRIGHT:
            case Orientation.WMSZ_BOTTOMLEFT:
                return true;

            default:
                return false;
        }
    }
}
