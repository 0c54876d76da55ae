/*
 * Chart edges a renderer can dock to, Fill for the whole area, or None.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public enum DockStyle
    {
        None,
        Top,
        Bottom,
        Left,
        Right,
        Fill
    }
}
