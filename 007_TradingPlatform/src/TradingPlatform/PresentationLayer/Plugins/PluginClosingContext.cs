namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>
    /// Determines the context of the plugin closing.
    /// </summary>
    public enum PluginClosingContext
    {
        /// <summary>
        /// Unknown is 0 and is the default context for IPlugin.Close and INativeWindow.Close when
        /// the caller does not give one.
        /// </summary>
        Unknown,
        /// <summary>
        /// Closing was performed by user.
        /// </summary>
        User,
        /// <summary>
        /// Closing was performed by closing workspace.
        /// </summary>
        CloseWorkspace,
        /// <summary>
        /// Closing was performed by closing app.
        /// </summary>
        CloseApplication,
        Automatic,
        Cancel,
        CloseButtonClick,
        CloseRequestByConnectPluginToPrams,
        ClosedByUserAction,
        ClosedInternally,
        Default,
        ForceClose,
        IgnoreUnsavedData,
        KeepCache,
        ManualClose,
        Security,
        Undefined,
        UserAction,
        UserInitiated,
        CloseWindow = ClosedInternally, // 046's brackets screen closes its own window
    }

}
