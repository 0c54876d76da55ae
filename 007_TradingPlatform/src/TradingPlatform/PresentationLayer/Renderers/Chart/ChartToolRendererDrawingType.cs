namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>
    /// Background is 0, so it is the default layer.
    /// </summary>
    public enum ChartToolRendererDrawingType
    {
        Background,
        Foreground
    }
}
