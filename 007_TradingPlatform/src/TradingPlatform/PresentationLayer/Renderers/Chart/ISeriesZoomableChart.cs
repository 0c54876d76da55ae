/*
 * A chart that reports its series zooming type and its last mouse position as a nullable Point.
 */
using System.Drawing;
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public interface ISeriesZoomableChart
    {
        SeriesChartZoomingType ZoomingType { get; }

        Point? LastMousePosition { get; }
    }
}
