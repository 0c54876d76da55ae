namespace TradingPlatform.PresentationLayer.Plugins.Abstractions.CustomActions;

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

    public AlertsManagerEventArgs()
    { }

    public AlertsManagerEventArgs(IAlertMonitor alertMonitor)
    {
        this.AlertMonitor = alertMonitor;
    }
}
