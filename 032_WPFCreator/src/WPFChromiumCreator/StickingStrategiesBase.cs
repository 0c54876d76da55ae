/*
 * Hooks a window's message loop once its handle exists and lets subclasses rewrite the rectangle
 * Windows proposes during a drag (WM_MOVING) or resize (WM_SIZING). The proposed RECT is read from
 * the pointer in lParam, passed to a virtual method, and written back only when that method
 * reports it handled, which makes the system use the new rectangle. It also flags when a size/move
 * loop is active and records the mouse offset from the window's top-left at its start. The static
 * helpers shift or resize a RECT passed by value and return the copy.
 */
using System;
using System.Runtime.InteropServices;
using System.Windows;
using System.Windows.Interop;
using WPFCreator;
using WPFCreator.WinAPI;

namespace WPFChromiumCreator;

internal abstract class StickingStrategiesBase : IDisposable
{
    /// <summary>
    /// True between WM_ENTERSIZEMOVE and WM_EXITSIZEMOVE, during any user drag or resize.
    /// </summary>
    public bool InSizingMode;
    protected MitanoWPFWindow window;
    protected System.Drawing.Point startMovingMouseOffset;

    /// <summary>
    /// The hook is only installed if this object exists before the window's SourceInitialized event
    /// fires.
    /// </summary>
    public StickingStrategiesBase(MitanoWPFWindow window)
    {
        this.window = window;
        this.window.SourceInitialized += this.Window_SourceInitialized;
    }

    public void Dispose()
    {
        if (this.window != null)
        {
            this.window.SourceInitialized -= this.Window_SourceInitialized;
        }
    }

    private void Window_SourceInitialized(object sender, EventArgs e)
    {
        var hwnd = (IntPtr)new WindowInteropHelper(this.window).Handle;
        HwndSource.FromHwnd(hwnd).AddHook(this.WndProc);
    }

    private IntPtr WndProc(IntPtr hwnd, int msg, IntPtr wParam, IntPtr lParam, ref bool handled)
    {
        switch (msg)
        {
            case WM.WM_ENTERSIZEMOVE:
                this.InSizingMode = true;
                var mouse = WPFMouse.GetMousePosition();
                this.startMovingMouseOffset.X = (int)(mouse.X - this.window.Left);
                this.startMovingMouseOffset.Y = (int)(mouse.Y - this.window.Top);
                break;

            case WM.WM_EXITSIZEMOVE:
                this.InSizingMode = false;
                break;

            case WM.WM_MOVING:
                RECT moveRect = (RECT)Marshal.PtrToStructure(lParam, typeof(RECT));
                RECT resulMovingRect = this.ProcessWMMoveRectangle(moveRect, out bool movingRectVosYProces);
                if (movingRectVosYProces)
                {
                    // Writing the struct back into lParam is what changes where the window goes or
                    // how it is sized.
                    Marshal.StructureToPtr(resulMovingRect, lParam, true);
                    handled = true;
                }
                break;

            case WM.WM_SIZING:
                RECT rect = (RECT)Marshal.PtrToStructure(lParam, typeof(RECT));
                RECT resultRect = this.ProcessWMSizeRectangle(rect, (int)wParam, out bool isProcessedResult);
                if (isProcessedResult)
                {
                    Marshal.StructureToPtr(resultRect, lParam, true);
                    handled = true;
                }
                break;
        }

        return IntPtr.Zero;
    }

    /// <summary>
    /// The defaults leave the rectangle untouched and report it unhandled, so messages pass through
    /// unchanged.
    /// </summary>
    protected virtual RECT ProcessWMMoveRectangle(RECT rectangle, out bool handled)
    {
        handled = false;
        return rectangle;
    }

    protected virtual RECT ProcessWMSizeRectangle(RECT rectangle, int sizingType, out bool handled)
    {
        handled = false;
        return rectangle;
    }

    /// <summary>
    /// Moves the rectangle so left equals value while keeping its width: left 100, right 400 and
    /// value 50 give delta 50 and right 350.
    /// </summary>
    protected static RECT OffsetRectX(RECT rectangle, int value)
    {
        int delta = rectangle.left - value;
        rectangle.left = value;
        rectangle.right -= delta;
        return rectangle;
    }

    protected static RECT OffsetRectY(RECT rectangle, int value)
    {
        int delta = rectangle.top - value;
        rectangle.top = value;
        rectangle.bottom -= delta;
        return rectangle;
    }

    /// <summary>
    /// Changes only the right edge; left stays where it is, so the width becomes value.
    /// </summary>
    protected static RECT SetWidth(RECT rectangle, int value)
    {
        rectangle.right = rectangle.left + value;
        return rectangle;
    }
}
