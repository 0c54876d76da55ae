/*
 * Replaces the browser's native context menu with a WPF ContextMenu of Cut, Copy, Paste and Select
 * all, and clears CEF's items outside editable content. CEF calls these handlers off the WPF
 * thread, so each change to the control goes through its Dispatcher. RunContextMenu builds and
 * opens the menu, and the menu's Closed event cancels the CEF callback; OnContextMenuDismissed
 * then clears the control's ContextMenu.
 */
using System.Windows.Controls;
using CefSharp;
using CefSharp.Wpf;

namespace WPFCreator;

/// <summary>
/// https://github.com/chromiumembedded/cef/blob/master/libcef/features/context_menu_params_public.h
/// </summary>
internal sealed class CustomMenuHandler : IContextMenuHandler
{
    public void OnBeforeContextMenu(IWebBrowser browserControl, 
        IBrowser browser, 
        IFrame frame, 
        IContextMenuParams parameters, 
        IMenuModel model)
    {
        // Clearing the model outside editable content leaves CEF no items to show there.
        if(!parameters.TypeFlags.HasFlag(ContextMenuType.Editable))
        { 
            model.Clear();
        }
    }

    public bool OnContextMenuCommand(IWebBrowser browserControl, 
        IBrowser browser, 
        IFrame frame, 
        IContextMenuParams parameters, 
        CefMenuCommand commandId, 
        CefEventFlags eventFlags)
    {
        // Returning true tells CEF the command was handled, so it runs no default action.
        return true;
    }

    public void OnContextMenuDismissed(IWebBrowser browserControl, 
        IBrowser browser, 
        IFrame frame)
    {
        if (browserControl is ChromiumWebBrowser chromiumBrowserControl)
        {
            _ = chromiumBrowserControl.Dispatcher.Invoke<ContextMenu>(() => 
            {
                chromiumBrowserControl.ContextMenu = null;
                return null;
            });
        }
    }

    public bool RunContextMenu(IWebBrowser browserControl, 
        IBrowser browser, 
        IFrame frame, 
        IContextMenuParams parameters,
        IMenuModel model, 
        IRunContextMenuCallback callback)
    {
        // Returning true below means this handler shows its own menu, and CEF waits until the
        // callback is continued or cancelled.
        var ctrl = (ChromiumWebBrowser)browserControl;
        var editState = parameters.EditStateFlags;

        ctrl.Dispatcher.Invoke(() =>
        {
            CreateDefaultTextMenu(ctrl, editState);
            // Relies on CreateDefaultTextMenu having assigned ctrl.ContextMenu; the callback is
            // cancelled and disposed when that menu closes.
            ctrl.ContextMenu.Closed += (s, e) =>
            {
                using (callback)
                {
                    callback.Cancel();
                }
            };
        });
        return true;
    }

    void CreateDefaultTextMenu(ChromiumWebBrowser browser, ContextMenuEditState editState)
    {
        var menu = new ContextMenu();
        // When a style dictionary is set it replaces any merged dictionaries on the menu;
        // otherwise default styling applies.
        var d = WPFChromiumCreator.ContextMenuResourceDictionaryStyle;

        if (d is not null)
        {
            menu.Resources.MergedDictionaries.Clear();
            menu.Resources.MergedDictionaries.Add(d);
        }

        // Each item is enabled only when CEF's edit-state flags allow that action at the clicked
        // spot.
        _ = menu.Items.Add(new MenuItem
        {
            Header = "Cut",
            Command = browser.CutCommand,
            IsEnabled = editState.HasFlag(ContextMenuEditState.CanCut)
        });
        
        _ = menu.Items.Add(new MenuItem
        {
            Header = "Copy",
            Command = browser.CopyCommand,
            IsEnabled = editState.HasFlag(ContextMenuEditState.CanCopy)
        });

        _ = menu.Items.Add(new MenuItem
        {
            Header = "Paste",
            Command = browser.PasteCommand,
            IsEnabled = editState.HasFlag(ContextMenuEditState.CanPaste)
        });

        _ = menu.Items.Add(new Separator());

        _ = menu.Items.Add(new MenuItem
        {
            Header = "Select all",
            Command = browser.SelectAllCommand,
            IsEnabled = editState.HasFlag(ContextMenuEditState.CanSelectAll)
        });

        menu.IsOpen = true;
        browser.ContextMenu = menu;
    }
}
