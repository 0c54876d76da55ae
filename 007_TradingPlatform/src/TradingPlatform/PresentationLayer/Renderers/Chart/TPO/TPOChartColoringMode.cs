/*
 * Colouring modes for a TPO chart: a single colour, up/down, heat map, and delta or volume, each
 * by profile, price or bars.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart.TPO
{
    public enum TPOChartColoringMode
    {
        SingleColor,
        UpDownProfile,
        UpDownBars,
        HeatMap,
        DeltaProfile,
        DeltaPrice,
        DeltaBars,
        VolumeProfile,
        VolumePrice,
        VolumeBars
    }
}
