/*
 * Directions for an offset; None is 0, the default.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public enum OfsetDirection
    {
        None,
        Left,
        Right,
        Top,
        Botom
    }
}
