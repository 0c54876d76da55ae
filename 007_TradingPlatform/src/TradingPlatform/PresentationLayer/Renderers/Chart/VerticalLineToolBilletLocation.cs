/*
 * Corners where a vertical line tool's billet can sit.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public enum VerticalLineToolBilletLocation
    {
        TopLeft, 
        TopRight, 
        BottomLeft,
        BottomRight
    }
}
