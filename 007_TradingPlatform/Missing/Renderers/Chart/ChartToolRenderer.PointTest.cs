// Chart centre: the point test the new-tool renderer asks the tools renderer for: a point inside the
// window's client area.
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public partial class ChartToolRenderer
    {
        internal static bool IsPointInsideWindow(ChartWindow window, int x, int y) => window != null && window.ClientRectangle.Contains(x, y);
    }
}
