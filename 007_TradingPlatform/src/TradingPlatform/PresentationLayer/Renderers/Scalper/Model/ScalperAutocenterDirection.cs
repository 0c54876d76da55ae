namespace TradingPlatform.PresentationLayer.Renderers.Scalper.Model
{
    /// <summary>
    /// Scalper vertical scroll autocenter
    /// </summary>
    public enum ScalperAutocenterDirection
    {
        /// <summary>
        /// Direction of the vertical scroll used for autocentering.
        /// </summary>
        None,
        Up,
        Down
    }
}
