namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>
    /// Anchored is 0 and the default.
    /// </summary>
    public enum CustomVWAPMode
    {
        Anchored,
        CustomRange
    }
}
