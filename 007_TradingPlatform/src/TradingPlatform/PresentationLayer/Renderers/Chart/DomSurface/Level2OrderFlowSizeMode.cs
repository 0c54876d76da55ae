namespace TradingPlatform.PresentationLayer.Renderers.Chart.DomSurface
{
    /// <summary>
    /// Auto is 0, so an unset size mode behaves as Auto.
    /// </summary>
    public enum Level2OrderFlowSizeMode
    {
        Auto,
        Custom,
        // the heat map renderer's name: the auto mode, bounds cut off by percent of the measured maximum
        Normalized = Auto,
    }
}
