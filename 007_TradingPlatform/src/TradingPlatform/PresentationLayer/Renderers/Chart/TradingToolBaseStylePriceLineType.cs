namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>
    /// Right is 0 and the default.
    /// </summary>
    public enum TradingToolBaseStylePriceLineType
    {
        Right,
        LeftRight,
        // the styles' names: the whole width; the left part
        Full = LeftRight,
        Left,
    }
}
