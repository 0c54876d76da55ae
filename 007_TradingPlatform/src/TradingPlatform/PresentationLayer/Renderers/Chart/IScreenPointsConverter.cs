/*
 * Changes a screen point through ref parameters for a given chart window and returns a bool.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public interface IScreenPointsConverter
    {
        bool Convert(ChartWindow window, ref double screenX, ref double screenY);
    }
}
