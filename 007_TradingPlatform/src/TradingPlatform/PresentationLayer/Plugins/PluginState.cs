namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>
    /// Defines plugin's current state. Read carefully before using.
    /// </summary>
    public enum PluginState
    {
        /// <summary>
        /// Internal. Do not use.
        /// </summary>
        None,
        /// <summary>
        /// Internal. Do not use.
        /// </summary>
        Constructor = 10,
        /// <summary>
        /// Internal. Do not use.
        /// </summary>
        WindowCreated = 20,
        /// <summary>
        /// Internal. Do not use.
        /// </summary>
        Initialized = 30,
        /// <summary>
        /// Internal. Do not use.
        /// </summary>
        SettingsApplied = 40,
        /// <summary>
        /// Internal. Do not use.
        /// </summary>
        Populated = 50,
        Active,
        Attached,
        BeforeShow,
        InitializeApplication,
        InitializedHidden,
        InitializedVisible,
        Initializing,
        InitializingFocusedContent,
        LaunchCompleted,
        Loaded,
        PopulatedFromWorkspace,
        Populating = 45, // populate under way, before Populated (the order entry's timer works from it on)
        Refresh = 63, // the value it had after Populating
        Running,
        Started,
        Stopping,
        WindowLoaded,
        WindowShown,
    }
}
