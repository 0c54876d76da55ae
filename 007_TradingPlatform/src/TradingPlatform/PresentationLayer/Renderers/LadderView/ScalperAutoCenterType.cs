namespace TradingPlatform.PresentationLayer.Renderers.LadderView
{
    /// <summary>
    /// Position of a price level after autocentering
    /// </summary>
    public enum ScalperAutoCenterType
    {
        /// <summary>
        /// Where the price level lands in the ladder after autocentering.
        /// </summary>
        Center, Bid, Ask
    }
}
