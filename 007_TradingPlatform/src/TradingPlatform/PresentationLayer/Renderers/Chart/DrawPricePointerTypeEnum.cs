namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>
    /// BidAsk is 0; LowPriority is last at 4.
    /// </summary>
    public enum DrawPricePointerTypeEnum
    {
        BidAsk, 

        Indicator, 

        Overlay,
        VisualTrading,

        LowPriority,
        AlertTrackLevel, // an alert line's price marker
    }
}
