namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>
    /// This interface is provide access to global refreshing and history reloading.
    /// </summary>
    public interface ISupportGlobalRefreshAndReloadHistory
    {
        /// <summary>
        /// Process global refreshing of all children controls/objects without data dumping but with global customization changes refreshing.
        /// Consumed by plugins that support buttons on the global plugin header (Refresh, Reload History)
        /// </summary>
        void RefreshHistory();

        /// <summary>
        /// Process global refreshing of all children controls/objects including data dumping and global customization changes refreshing.
        /// Consumed by plugins that support buttons on the global plugin header (Refresh, Reload History)
        /// </summary>
        void ReloadHistory();
    }
}
