namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>
    /// Describes the possible reason why the plugin called the <see cref="IPlugin.Populate"/> method.
    /// </summary>
    public enum PopulateReason
    {
        /// <summary>
        /// The connections state was changed.
        /// </summary>
        ConnectionStateChanged,
        /// <summary>
        /// The reason is unknown.
        /// </summary>
        Unknown
    }
}
