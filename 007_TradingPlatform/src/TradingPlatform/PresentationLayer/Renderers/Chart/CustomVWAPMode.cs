namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>
    /// Anchored is 0 and the default.
    /// </summary>
    public enum CustomVWAPMode
    {
        Anchored,
        CustomRange,
        TimeInterval = CustomRange, // the VWAP drawing's name: from the left point to the right one
    }
}
