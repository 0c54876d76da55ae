namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>
    /// Vertical is 0 and is what an unset field holds.
    /// </summary>
    public enum ChartPlateRendererAlignmentMode
    {
        Vertical,
        Horizontal,
        // the chart's initial value's name (the chart sets Vertical when it is built)
        Right = Vertical
    }
}
