/*
 * Event data naming the plugin that a windows-manager event concerns, set only at initialization.
 */
using System;

namespace TradingPlatform.PresentationLayer.Plugins.Plugins;

public class WindowsManagerEventArgs : EventArgs
{
    private readonly IPlugin _plugin;

    public IPlugin Plugin
    {
        get => _plugin;
        init => _plugin = value;
    }
}
