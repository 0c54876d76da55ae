/*
 * Carries a plugin's state change to event handlers: the state it left and the state it entered,
 * both fixed once the object is initialized.
 */
using System;

namespace TradingPlatform.PresentationLayer.Plugins.Plugins;

public class PluginEventArgs : EventArgs
{
    private readonly PluginState _previousState;
    private readonly PluginState _currentState;
    public PluginState PreviousState
    {
        get => _previousState;
        init => _previousState = value;
    }

    public PluginState CurrentState
    {
        get => _currentState;
        init => _currentState = value;
    }
}
