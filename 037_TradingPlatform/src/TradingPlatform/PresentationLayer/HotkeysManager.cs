/*
 * Routes key events from the UI to the active plugin. A key-down is dropped for NativeKey.None, a
 * null plugin, a plugin that is an IHotkeyBlocker with IsHotkeysBlocked set, or a focused input.
 * Alt+F3 opens plugin selection. Otherwise the plugin and then the Application may handle it as a
 * hotkey, and plugin.OnKeyDown runs only if neither does. Exceptions are logged, never rethrown.
 */
using System;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;

namespace TradingPlatform.PresentationLayer
{
    public static class HotkeysManager
    {
        public static void ProcessHotkey(NativeKeyEventArgs e, Plugin plugin)
        {
            try
            {
                if (e.Key == NativeKey.None || plugin == null || (plugin is IHotkeyBlocker hb && hb.IsHotkeysBlocked))
                    return;
                if (Plugin.IsAnyInputFocused(plugin, e))
                    return;

                if (e.Key == NativeKey.F3 && e.Modifiers == NativeModifierKeys.Alt)
                {
                    Application.Instance.SendCommand(new ApplicationCommandSelectPlugins());
                    return;
                }

                // The plugin is asked first, so it can take a hotkey before the Application does;
                // the first listener that returns true ends processing.
                Plugins.Hotkeys.IHotkeyListener[] listeners = new Plugins.Hotkeys.IHotkeyListener[] { plugin, Application.Instance };
                bool res = false;
                foreach (Plugins.Hotkeys.IHotkeyListener listener in listeners)
                {
                    try
                    {
                        res |= listener.ProcessHotkey(e, plugin);
                        if (res)
                            return;
                    }
                    catch (Exception ex)
                    {
                        // A listener that throws is logged and treated as not having handled the
                        // key, so the next listener still gets it.
                        Core.Instance.Loggers.Log(ex);
                    }
                }

                // Reached only when no listener returned true.
                plugin.OnKeyDown(e);
                return;
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
        }

        public static void ProcessKeyUp(NativeKeyEventArgs e, Plugin plugin)
        {
            try
            {
                if (e.Key == NativeKey.None || plugin == null)
                    return;

                if (Plugin.IsInputFocused(plugin, e))
                {
                    // While an input has focus, Space and Return key-ups are marked handled and
                    // never reach plugin.OnKeyUp; other keys are only kept from the plugin.
                    if (e.Key == NativeKey.Space || e.Key == NativeKey.Return)
                        e.Handled = true;
                    return;
                }

                plugin.OnKeyUp(e);
                return;
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
        }
    }
}
