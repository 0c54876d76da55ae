/*
 * Supplies the templates that the open-template hotkey can choose from, fetched with a
 * template-list command and awaited the same way as plugins. It polls every 100 ms for up to about
 * one second, blocking the caller, and returns an empty list if no reply with items comes in time.
 */
using System.Collections.Generic;
using System.Threading;
using System.Linq;
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Plugins.Hotkeys.Custom.Collection;

public sealed class OpenTemplateCustomHotkeyInformation : OpenPluginBaseCustomHotkeyInformation
{
    public OpenTemplateCustomHotkeyInformation(NativeKey key, NativeModifierKeys modifiers, string name, string id) : base(string.Empty, key, modifiers, CustomHotkeysType.OpenTemplate, name, id)
    {
    }

    public override IList<IPluginInfoBase> GetAvailablePlugins()
    {
        List<IPluginInfoBase> availablePlugins = new List<IPluginInfoBase>();

        Application.Instance.SendCommand(new ApplicationCommandGetTemeplates
        {
            CommandCallback = (IPluginInfoBase[] plugins) =>
            {
                availablePlugins = plugins.ToList();
            }
        });

        CancellationTokenSource token = new CancellationTokenSource(1000);

        while (!token.IsCancellationRequested && availablePlugins.Count == 0)
        {
            Thread.Sleep(100);
        }

        return availablePlugins;
    }
}
