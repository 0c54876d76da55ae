namespace LadderViewPanelPlugins;

/// <summary>
/// The events the embedded order entry raises (its plugin info's SupportedEvents); the scalper-like panels subscribe
/// to them by these members' names (written from their callers).
/// </summary>
public enum OrderEntryPluginEvent
{
    SelectedSymbolChanged,
    SelectedAccountChanged,
    OrderParametersChanged,
}

/// <summary>
/// The embedded panels' interface events by name: the order entry's close and settings buttons, and the embedded time
/// and sales' visibility event (the panel raises it on the time and sales to reset it).
/// </summary>
public enum UserInterfaceEvents
{
    OnOEVisibilityChanged,
    OnCallOrderEntrySettings,
    ExternalVisibleChanged,
}
