/*
 * True only for a HistoryAggregationTick instance or a subclass of it, and a null aggregation
 * gives false.
 */
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.Extensions
{
    public static class HistoryAggregationExtensions
    {
        public static bool IsOneTick(this HistoryAggregation aggregation) => aggregation is HistoryAggregationTick;
    }
}
