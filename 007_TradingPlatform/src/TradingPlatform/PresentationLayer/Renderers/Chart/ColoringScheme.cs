namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>
    /// Side is 0 and the default.
    /// </summary>
    public enum ColoringScheme
    {
        Side,
        PnL,
        // the P&L plate style's name (h/chartrest): coloured by profitability
        Profitability = PnL,
    }
}
