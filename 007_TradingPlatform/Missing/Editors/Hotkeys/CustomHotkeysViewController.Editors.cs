using System;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers.CustomHotkeys.Editors;

namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers.CustomHotkeys;

/// <summary>The add/remove methods under which HotkeyListViewController (obfuscated names) hooks the list's events.</summary>
internal partial class CustomHotkeysViewController
{
    /// <summary>Adds a handler of OnControllerAdd.</summary>
    public void 낿(Action<CustomHotkeyViewController> handler) => OnControllerAdd += handler;

    /// <summary>Adds a handler of OnControllerRemove.</summary>
    public void 낭(Action<CustomHotkeyViewController> handler) => OnControllerRemove += handler;

    public void 낒(Action<CustomHotkeyViewController> handler) => OnControllerAdd -= handler;

    public void 넌(Action<CustomHotkeyViewController> handler) => OnControllerRemove -= handler;
}
