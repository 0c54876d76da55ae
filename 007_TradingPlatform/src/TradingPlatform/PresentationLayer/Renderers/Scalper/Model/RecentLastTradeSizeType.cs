namespace TradingPlatform.PresentationLayer.Renderers.Scalper.Model
{
    /// <summary>
    /// Recent trade type
    /// </summary>
    public enum RecentLastTradeSizeType
    {
        /// <summary>
        /// Recent trade size shows only the last trade or an accumulated total.
        /// </summary>
        OnlyLast,
        Cumulative
    }
}
