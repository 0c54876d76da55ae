/*
 * Popup editing window that refuses to reopen at the exact pointer position that just closed it.
 * When closed by a second click with recording enabled, CloseOrHideWindow stores the pointer
 * position; the next _ShowSync compares the current pointer with it, clears it either way, and
 * skips showing on a match, so the click that closes the popup does not reopen it.
 */
using System.Drawing;
using System.Windows;
using System.Windows.Interop;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Threading;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using WPFCreator.WinAPI;
using WPFChromiumCreator;

namespace WPFCreator
{
    internal class WPFPopupEditingWindow : MitanoWPFWindow
    {
        /// <summary>
        /// Derived classes set this false to turn off recording on close.
        /// </summary>
        protected bool storeHideWindowCoordOnClose;
        /// <summary>
        /// Point.Empty means no suppression is pending.
        /// </summary>
        System.Drawing.Point hideWindowCoord;

        public WPFPopupEditingWindow(NativeWindowParameters windowParameters)
            : base(windowParameters)
        {
            storeHideWindowCoordOnClose = true;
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
        }

        internal override void CloseOrHideWindow(PluginClosingContext context = PluginClosingContext.UserAction)
        {
            base.CloseOrHideWindow(context);
            if (storeHideWindowCoordOnClose && CloseWindowBySecondClick)
            {
                hideWindowCoord = WPFMouse.Instance.Position;
            }
        }
    }
}
