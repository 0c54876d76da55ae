namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>
    /// Side is 0 and the default.
    /// </summary>
    public enum ColoringScheme
    {
        Side,
        PnL
    }
}
