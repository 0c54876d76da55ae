namespace TradingPlatform.PresentationLayer.Renderers.Table;

public partial class Table
{
    /// <summary>
    /// Checks the alerts against every row again; with <paramref name="clearCache"/> the alerts first forget their last
    /// results, so colouring actions whose colours changed reach rows that had already triggered (the positions panel).
    /// </summary>
    public void ApplyAlertTrigger(bool clearCache)
    {
        if (clearCache)
            foreach (AlertBase alert in alerts.alerts)
                alert.ClearCache();
        ApplyAlertTrigger();
    }
}

public partial class Table
{
    /// <summary>Unselects every row.</summary>
    public void ClearSelection()
    {
        if (selectedItemIds.Count == 0)
            return;
        selectedItemIds.Clear();
        RaiseSelectionChanged();
        bg.IsDirty = true;
    }
}
