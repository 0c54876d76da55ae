/*
 * Bar prices a TPO chart marks: open, close, halfback, or combinations of them.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart.TPO
{
    public enum TPOChartBarPriceType
    {
        None,
        Open,
        Close,
        Halfback,
        CloseAndOpen,
        CloseAndOpenAndHalfback
    }
}
