/*
 * Where a point scrolled into view lands: in the middle, at the left border, or at the left border
 * with an offset.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public enum EnsureVisibleType
    {
        Middle,
        LeftBorder,
        LeftBorderWithOfsset
    }
}
