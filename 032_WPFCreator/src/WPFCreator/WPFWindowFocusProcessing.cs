/*
 * Tracks a chain of open popup editing windows and closes it when activation moves outside the
 * chain. A lazily created singleton keeps a stack, and Process receives each newly activated
 * window. A popup whose owner is the stack top is pushed as a nested popup. A popup with any other
 * owner first closes the whole stack, except itself, and is then pushed. Any non-popup window
 * closes the stack, as does deactivation of the application. Closing pops and hides each window,
 * then closes every open WPF Popup on the UI thread.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls.Primitives;
using System.Windows.Interop;
using TradingPlatform.BusinessLayer;
using WPFChromiumCreator;

namespace WPFCreator
{
    internal class WPFWindowFocusProcessing
    {
        private static WPFWindowFocusProcessing instance;
        private readonly Stack<WPFPopupEditingWindow> popupWindowsStack;

        internal static WPFWindowFocusProcessing Instance
        {
            get
            {
                if (instance == null)
                    instance = new WPFWindowFocusProcessing();
                return instance;
            }
        }

        private WPFWindowFocusProcessing()
        {
            popupWindowsStack = new Stack<WPFPopupEditingWindow>();

            // Subscribed once, because the private constructor runs only when the singleton is
            // first created.
            Application.Current.Deactivated += (o, e) =>
            {
                ClosePopupWindowStack();
            };
        }

        internal void Process(MitanoWPFWindow newActivatedWindow)
        {
            WPFPopupEditingWindow popupWindow = newActivatedWindow as WPFPopupEditingWindow;
            if (popupWindow != null)
            {
                // Example: with stack [A], B activating with owner A is pushed, giving [A, B]; C
                // activating with owner X closes B and A, then is pushed, giving [C].
                if (popupWindowsStack.Count > 0)
                    if (popupWindowsStack.Peek() != newActivatedWindow.OwnerWindow)
                        ClosePopupWindowStack(popupWindow);

                popupWindowsStack.Push(popupWindow);
            }
            else
                ClosePopupWindowStack();
        }

        private void ClosePopupWindowStack(WPFPopupEditingWindow skipWindow = null)
        {
            while (popupWindowsStack.Count > 0)
            {
                try
                {
                    // Popping inside the try removes a window even when its close throws, so the
                    // loop always drains the stack.
                    var windowToClose = popupWindowsStack.Pop();
                    // The skip window is dropped from the stack without being closed; Process
                    // pushes it back right after.
                    if (windowToClose == skipWindow)
                        continue;
                    windowToClose.CloseOrHideWindow();
                }
                catch (Exception e)
                {
                    Core.Instance.Loggers.Log(e);
                }
            }

            // close all drop downs
            Application.Current.Dispatcher.Invoke(() =>
            {
                try
                {
                    // A root visual whose Parent is a Popup marks an open drop-down; matches are
                    // copied to a list first, so closing them does not change the sequence being
                    // enumerated. Dispatcher.Invoke runs this synchronously on the UI thread
                    // before the method returns.
                    PresentationSource.CurrentSources.OfType<HwndSource>().Select(h => h.RootVisual).OfType<FrameworkElement>()
                        .Select(f => f.Parent).OfType<Popup>().Where(popup => popup.IsOpen)
                        .ToList().ForEach(popup => popup.IsOpen = false);
                }
                catch (Exception e)
                {
                    Core.Instance.Loggers.Log(e);
                }
            });
        }
    }
}
