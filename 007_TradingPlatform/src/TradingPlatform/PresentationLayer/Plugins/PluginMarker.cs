namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>
    /// Determines the plugin marker.
    /// </summary>
    public enum PluginMarker
    {
        /// <summary>
        /// The plugin has no marker.
        /// </summary>
        None,
        /// <summary>
        /// Color has the explicit value 1, and None is 0.
        /// </summary>
        Color = 1
    }
}
