/*
 * Whether copying drawings takes all of them or only the selected ones.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands.Drawings
{
    public enum CopyDrawingsScope
    {
        All,
        Selected
    }
}
