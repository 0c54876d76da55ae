/*
 * Supplies the plugins that the open-plugin hotkey can choose from, by asking the application for
 * them and waiting a short time for the reply.
 */
using System.Collections.Generic;
using System.Threading;
using System.Linq;
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Plugins.Hotkeys.Custom.Collection;

public sealed class OpenPluginCustomHotkeyInformation : OpenPluginBaseCustomHotkeyInformation
{
    public OpenPluginCustomHotkeyInformation(NativeKey key, NativeModifierKeys modifiers, string name, string id) : this(string.Empty, key, modifiers, name, id)
    {
    }

    public OpenPluginCustomHotkeyInformation(string pluginName, NativeKey key, NativeModifierKeys modifiers, string name, string id) : this(pluginName, key, modifiers, CustomHotkeysType.OpenPlugin, name, id)
    {
    }

    public OpenPluginCustomHotkeyInformation(string pluginName, NativeKey key, NativeModifierKeys modifiers, CustomHotkeysType openPluginHotkeysType, string name, string id) : base(pluginName, key, modifiers, openPluginHotkeysType, name, id)
    {
    }

    public override IList<IPluginInfoBase> GetAvailablePlugins()
    {
        List<IPluginInfoBase> availablePlugins = new List<IPluginInfoBase>();

        Application.Instance.SendCommand(new ApplicationCommandGetPlugins
        {
            CommandCallback = (IPluginInfoBase[] plugins) =>
            {
                // The callback replaces the list, which the loop below watches for a non-empty
                // count.
                availablePlugins = plugins.ToList();
            }
        });

        // Polls every 100 ms for up to about 1000 ms, blocking the calling thread. It skips the
        // wait if the callback already delivered plugins, and returns an empty list if none arrive
        // in time.
        CancellationTokenSource token = new CancellationTokenSource(1000);

        while (!token.IsCancellationRequested && availablePlugins.Count == 0)
        {
            Thread.Sleep(100);
        }

        return availablePlugins;
    }
}
