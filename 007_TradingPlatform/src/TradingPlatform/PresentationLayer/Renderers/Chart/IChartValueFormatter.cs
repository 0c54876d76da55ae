/*
 * Contract for turning chart values into legend and value text by level.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public interface IChartValueFormatter
    {
        string FormatLegend(int level, double value);
        string FormatValue(int level, double value);
    }
}
