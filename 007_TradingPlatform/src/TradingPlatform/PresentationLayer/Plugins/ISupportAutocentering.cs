namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>
    /// This interface is provide access to autocenter.
    /// </summary>
    public interface ISupportAutocentering
    {
        /// <summary>
        /// This method is shouled auto center price scale.
        /// </summary>
        void Autocenter();
    }
}
