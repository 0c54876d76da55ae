/*
 * Line types for a relation setting: normal, one-tick last, or bid/ask.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public enum RelationSettingLineType
    {
        Normal,
        OneTickLast,
        BidAsk,
    }
}
