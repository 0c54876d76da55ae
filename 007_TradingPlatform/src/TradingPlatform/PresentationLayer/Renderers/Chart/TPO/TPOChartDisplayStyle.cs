/*
 * Whether a TPO chart shows letters or boxes.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart.TPO
{
    public enum TPOChartDisplayStyle
    {
        Letters,
        Boxes,
    }

}
