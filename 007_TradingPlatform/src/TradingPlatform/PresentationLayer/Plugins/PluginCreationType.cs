namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>
    /// Describes plugin's creation type. Can be either a new one, or the one loaded from *.wrks.
    /// </summary>
    public enum PluginCreationType
    {
        /// <summary>
        /// New plugin's instance created by user.
        /// </summary>
        New,
        /// <summary>
        /// Plugin's instance loaded from *.wrks.
        /// </summary>
        LoadedFromWrk,
        Direct,
    }
}
