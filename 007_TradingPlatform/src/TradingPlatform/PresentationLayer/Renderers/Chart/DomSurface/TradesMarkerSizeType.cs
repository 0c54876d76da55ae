/*
 * Whether trade markers scale with the trade's size or keep a fixed size.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart.DomSurface
{
    public enum TradesMarkerSizeType
    {
        DependsOnTradeSize,
        Fixed
    }
}
