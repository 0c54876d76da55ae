/*
 * Shapes for trade markers: circle, rectangle or triangle.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart.DomSurface
{
    public enum TradesMarkerType
    {
        Circle,
        Rectangle,
        Triangle
    }

}
