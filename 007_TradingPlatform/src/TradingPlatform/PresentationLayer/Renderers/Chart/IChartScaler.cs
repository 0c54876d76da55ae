/*
 * Contract for finding a window's displayed value range, returning whether one was found.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public interface IChartScaler
    {
        bool FindMinMax(out double min, out double max, ChartWindow window);
    }
}
