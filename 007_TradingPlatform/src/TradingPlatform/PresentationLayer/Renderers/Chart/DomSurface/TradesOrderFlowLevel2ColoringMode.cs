namespace TradingPlatform.PresentationLayer.Renderers.Chart.DomSurface
{
    /// <summary>
    /// Monochrome is 0; Heatmap is 2, the last of the implicit values.
    /// </summary>
    public enum TradesOrderFlowLevel2ColoringMode
    {
        Monochrome,
        Bichrome,
        Heatmap
    }
}
