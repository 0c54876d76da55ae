/*
 * Whether a TPA strategy tool's control buttons sit at the bottom or the top.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public enum TPAStrategyDataCacheToolControlButtonsPosition
    {
        Bottom,
        Top
    }
}
