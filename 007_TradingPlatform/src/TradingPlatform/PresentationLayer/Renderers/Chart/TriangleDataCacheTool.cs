/*
 * Defines a fillable triangle drawing fixed at three points. The constructor allocates three, and
 * the minimum and maximum counts both return 3, so the point count cannot grow or shrink.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Chart;

    public class TriangleDataCacheTool : FillableDataCacheTool
    {
        public override DrawingType Type
        {
            get
            {
                return DrawingType.Triangle;
            }
        }

        public TriangleDataCacheTool() : base()
        {
            InitPoints(3);
        }

        public override int MinPointsCount
        {
            get
            {
                return 3;
            }
        }

        public override int MaxPointsCount
        {
            get
            {
                return 3;
            }
        }
    }
}
