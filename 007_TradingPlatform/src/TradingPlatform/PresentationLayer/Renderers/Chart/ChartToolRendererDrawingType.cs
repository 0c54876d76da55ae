namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>
    /// Background is 0, so it is the default layer.
    /// </summary>
    public enum ChartToolRendererDrawingType
    {
        Background,
        Foreground,
        BackgroundOver, // drawn over the background, under the bars
    }
}
