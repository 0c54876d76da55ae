/*
 * Defines a base tool whose drawing type is None; it starts with one point and needs at least one,
 * and it takes its maximum point count from DataCacheTool.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    using TradingPlatform.BusinessLayer.Chart;

    public class TradingToolBaseDataCacheTool : DataCacheTool
    {
        public override DrawingType Type
        {
            get
            {
                return DrawingType.None;
            }
        }

        public TradingToolBaseDataCacheTool() : base()
        {
            InitPoints(1);
        }

        public override int MinPointsCount
        {
            get
            {
                return 1;
            }
        }
    }
}
