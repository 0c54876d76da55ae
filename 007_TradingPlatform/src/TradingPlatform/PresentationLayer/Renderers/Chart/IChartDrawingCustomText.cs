/*
 * A chart drawing that supplies read-only custom text.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public interface IChartDrawingCustomText
    {
        string CustomText { get; }
    }
}
