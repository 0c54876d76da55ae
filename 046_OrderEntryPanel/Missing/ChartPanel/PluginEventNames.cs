namespace ChartPanel
{
    // ChartPanel: the names of the events the chart panel raises on / subscribes to at its embedded panels (the power
    // trades table, the embedded time & sales), written from those callers: each is the event name the embedded panel
    // lists in its SupportedEvents.
    internal static class PluginDependencyEvent
    {
        public const string AllowBarSelectionChanged = "AllowBarSelectionChanged";
        public const string OnClear = "OnClear";
        public const string OnRowSelected = "OnRowSelected";
        public const string OnVisibilityChanged = "OnVisibilityChanged";
        public const string VolumeAreaAdded = "VolumeAreaAdded";
        public const string VolumeAreaSelected = "VolumeAreaSelected";
    }

    internal static class PluginExternalCommand
    {
        public const string ExternalVisibleChanged = "ExternalVisibleChanged";
    }
}
