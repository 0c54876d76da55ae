/*
 * Selection modes for drawings; All is 0, the default.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public enum DrawingSelectionMode
    {
        All,
        X,
        Y
    }
}
