namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>
    /// This interface is provide access to native screens.
    /// </summary>
    public interface INativeScreens
    {
        /// <summary>
        /// The factory allows you to determine the main monitor.
        /// </summary>
        NativeScreen PrimaryScreen { get; }

        /// <summary>
        /// The factory allows you to determine all of the monitors.
        /// </summary>
        NativeScreen[] AllScreens { get; }
    }
}
