/*
 * Whether a TPO value-area profile is split off or overlapped.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart.TPO
{
    public enum TPOChartVAProfilePosition
    {
        Split,
        Overlapped
    }
}
