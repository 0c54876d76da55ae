/*
 * Fibonacci time zone drawing tool built on the horizontally moving base. It is anchored by a
 * single point, since MinPointsCount and MaxPointsCount are both 1 and one point slot is reserved.
 */
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public class FibonacciTimeZoneDataCacheTool : HorizontalMovingDataCacheTool
    {
        public override DrawingType Type { get { return DrawingType.FibonacciTimeZone; } }

        public FibonacciTimeZoneDataCacheTool() : base()
        {
            InitPoints(1);
        }

        public override int MaxPointsCount { get { return 1; } }
        
        public override int MinPointsCount { get { return 1; } }
    }
}
