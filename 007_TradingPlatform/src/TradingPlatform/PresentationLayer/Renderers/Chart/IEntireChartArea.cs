/*
 * An item that reports whether it covers the entire chart area.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public interface IEntireChartArea
    {
        bool IsEntireChartArea { get; }
    }
}
