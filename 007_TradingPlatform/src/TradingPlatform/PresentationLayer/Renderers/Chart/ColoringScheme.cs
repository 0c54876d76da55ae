namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>
    /// Side is 0 and the default.
    /// </summary>
    public enum ColoringScheme
    {
        Side,
        // the position view's name: one colour for each side, not by profit
        Single = Side,
        PnL,
        // the P&L plate style's name: coloured by profitability
        Profitability = PnL,
    }
}
