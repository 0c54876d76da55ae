/*
 * Circle drawing defined by exactly two points. The 82 points set up in the constructor are those
 * two plus the 80 additional points the tool reports.
 */
using TradingPlatform.BusinessLayer.Chart;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public class CircleDataCacheTool : FillableDataCacheTool
    {
        public override DrawingType Type => DrawingType.Circle;

        public CircleDataCacheTool()
        {
            InitPoints(82);
        }

        public override int MinPointsCount => 2;

        public override int MaxPointsCount => 2;

        public override int AdditionalPointsCount => 80;
    }
}
