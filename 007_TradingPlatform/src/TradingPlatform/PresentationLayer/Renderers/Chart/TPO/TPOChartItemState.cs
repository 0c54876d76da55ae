/*
 * Split states of a TPO chart item: standard, split, or both in either order.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart.TPO
{
    public enum TPOChartItemState
    {
        Standard,
        Split,
        StandardAndSplit,
        SplitAndStandard
    }
}
