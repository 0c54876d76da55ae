/*
 * Popup window that never takes activation and hides when MouseAction reports a pointer position
 * while the pointer is outside it. It is shown without activation, kept out of the taskbar and
 * focus, answers WM_MOUSEACTIVATE with MA_NOACTIVATE, and adds WS_EX_NOACTIVATE to its extended
 * style on activation. Each real show registers it with MonitorMouseActivity and each close
 * unregisters it. MouseAction records where it hid the window, and the next show at that same
 * position is skipped.
 */
using System;
using System.Windows;
using System.Windows.Input;
using System.Windows.Interop;
using System.Drawing;
using WPFCreator.WinAPI;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.BusinessLayer;
using WPFChromiumCreator;

namespace WPFCreator
{
    internal sealed class WPFPopupWindow : WPFPopupEditingWindow, IMonitorMouseItem
    {
        /// <summary>
        /// Separate from the base class's field of the same name; this one is set by MouseAction,
        /// not on close.
        /// </summary>
        System.Drawing.Point hideWindowCoord;
        bool mouseIn;

        public WPFPopupWindow(NativeWindowParameters windowParameters)
            : base(windowParameters)
        {
            ShowActivated = false;
            ShowInTaskbar = false;
            // Turns off the base class's recording on close, since MouseAction records the
            // position here.
            storeHideWindowCoordOnClose = false;
            Focusable = false;
            if (Browser != null)
                ((NativeHTMLControl)Browser).Focusable = false;
        }

        protected override void _ShowSync()
        {
            if (WPFMouse.GetMousePosition() == hideWindowCoord)
            {
                hideWindowCoord = System.Drawing.Point.Empty;
                return;
            }
            hideWindowCoord = System.Drawing.Point.Empty;

            base._ShowSync();

            // Registration happens only after a real show, so a skipped show leaves the window
            // unregistered.
            MonitorMouseActivity.AddMonitor(this);
        }

        protected override void OnSourceInitialized(EventArgs e)
        {
            base.OnSourceInitialized(e);

            // The hook needs the native handle, which exists once source initialization has run.
            HwndSource source = HwndSource.FromHwnd(new WindowInteropHelper(this).Handle);
            source.AddHook(new HwndSourceHook(WindowProc));
        }

        private static IntPtr WindowProc(IntPtr hwnd, int msg, IntPtr wParam, IntPtr lParam, ref bool handled)
        {
            switch (msg)
            {
                // Do not activate when we are clicked
                case WinMessages.WM_MOUSEACTIVATE:
                    handled = true;
                    return new IntPtr(WinMessages.MA_NOACTIVATE);
            }

            return IntPtr.Zero;
        }

        public void MouseAction(int x, int y)
        {
            // mouseIn is maintained by OnMouseEnter and OnMouseLeave, so a reported action over
            // the popup leaves it open.
            if (!mouseIn)
            {
                CloseOrHideWindow();

                hideWindowCoord = new System.Drawing.Point(x, y);
            }
        }

        internal override void CloseOrHideWindow(PluginClosingContext context = PluginClosingContext.UserAction)
        {
            // Undoes the registration made in _ShowSync before hiding.
            MonitorMouseActivity.RemoveMonitor(this);

            base.CloseOrHideWindow();
        }

        protected override void OnActivated(EventArgs e)
        {
            WindowInteropHelper helper = new WindowInteropHelper(this);
            // Reads the current extended style and ORs in WS_EX_NOACTIVATE, keeping the other
            // style bits, so later clicks do not activate the window.
            WinAPI.WinAPI.SetWindowLong(helper.Handle, WinAPI.WinAPI.GWL.GWL_EXSTYLE, WinAPI.WinAPI.GetWindowLong(helper.Handle, WinAPI.WinAPI.GWL.GWL_EXSTYLE) | WinAPI.WinAPI.WS.WS_EX_NOACTIVATE);

            base.OnActivated(e);
        }

        protected override void OnMouseLeave(MouseEventArgs e)
        {
            base.OnMouseLeave(e);
            mouseIn = false;
        }

        protected override void OnMouseEnter(MouseEventArgs e)
        {
            base.OnMouseEnter(e);
            mouseIn = true;
        }
    }
}
