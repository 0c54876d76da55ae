using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Plugins.Abstractions.CustomActions.Models;

/// <summary>An alert monitor changed (its state, its settings) or fired.</summary>
public class AlertMonitorEventArgs : EventArgs
{
    public IAlertMonitor AlertMonitor { get; init; }

    public AlertMonitorEventArgs()
    { }

    public AlertMonitorEventArgs(IAlertMonitor alertMonitor)
    {
        this.AlertMonitor = alertMonitor;
    }
}

/// <summary>The alerts manager's list changed: a monitor added, changed or removed.</summary>
public class AlertsManagerEventArgs : EventArgs
{
    public IAlertMonitor AlertMonitor { get; init; }

    /// <summary>Whether the monitor was created, changed or deleted.</summary>
    public EntityLifecycle Lifecycle { get; init; }

    public AlertsManagerEventArgs()
    { }

    public AlertsManagerEventArgs(IAlertMonitor alertMonitor)
    {
        this.AlertMonitor = alertMonitor;
    }
}
