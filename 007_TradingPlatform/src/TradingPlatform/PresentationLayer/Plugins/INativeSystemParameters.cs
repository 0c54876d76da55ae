namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>
    /// This interface is provide access to native system parameters.
    /// </summary>
    public interface INativeSystemParameters
    {
        /// <summary>
        /// Returns flag if  swap buttons at mouse is enabled.
        /// </summary>
        bool SwapButtons { get; }
    }
}
