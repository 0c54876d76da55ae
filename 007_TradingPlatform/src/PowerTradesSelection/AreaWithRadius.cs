/*
 * Pairs a power-trades area with a radius value, and both stay fixed after construction.
 */
using TradingPlatform.PresentationLayer.Renderers.Chart.VolumeAnalysisRenderers.PowerTrades;


namespace PowerTradesSelection;

internal class AreaWithRadius
{
    public PowerTradesArea Area { get; private set; }
    public float InternalRadius { get; private set; }

    public AreaWithRadius(PowerTradesArea area, float internalRadius)
    {
        Area = area;
        InternalRadius = internalRadius;
    }
}
