/*
 * Orders are compared by time or by id; ByTime is the default.
 */
namespace TradingPlatform.PresentationLayer.Renderers.LadderView
{
    public enum ScalperOrderComparerType
    {
        ByTime, ById
    }
}
