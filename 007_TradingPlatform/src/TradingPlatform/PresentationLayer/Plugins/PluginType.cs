namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>
    /// Plugin type
    /// </summary>
    public enum PluginType
    {
        /// <summary>
        /// Unable to dock the plugin on the platform layer.
        /// </summary>
        Panel = 0,
        /// <summary>
        /// It can be placed on the platform layer, but also as a standalone window plugin, no restrictions to this style.
        /// Currently unused.
        /// </summary>
        Other = 1
    }
}
