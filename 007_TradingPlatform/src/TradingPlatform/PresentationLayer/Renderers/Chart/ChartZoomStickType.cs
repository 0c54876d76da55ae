/*
 * Points a chart zoom can stick to: the last bar or the cursor.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public enum ChartZoomStickType
    {
        LastBar,
        Cursor
    }
}
