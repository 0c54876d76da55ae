namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>
    /// Implements ability to reset DOM data.
    /// </summary>
    public interface ISupportDomReset
    {
        /// <summary>
        /// Resets the recent bid/ask/and cumulative trade size.
        /// </summary>
        void ResetRecentBidAskCumulativeTradeSize();

        /// <summary>
        /// Resets small liquidity changes to zero.
        /// </summary>
        void ResetLiquidityChanges();

        /// <summary>
        /// Resets the number of liquidity changes to zero.
        /// </summary>
        void ResetLiquidityNumberOfChanges();
    }
}
