namespace TradingPlatform.PresentationLayer.Renderers.Chart.DomSurface
{
    /// <summary>
    /// Monochrome is 0; Heatmap is 2, the last of the implicit values.
    /// </summary>
    public enum TradesOrderFlowLevel2ColoringMode
    {
        Monochrome,
        Bichrome,
        Heatmap,
        // 046's order flow surface renderer: a two-colour mode drawn fully opaque (no setting offers it)
        BichromeYellowPink,
    }
}
