/*
 * Gann grid tool built on BaseGannDataCacheTool. It reports its drawing type and fixes its anchor
 * count at exactly two.
 */
using TradingPlatform.BusinessLayer.Chart;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public class GannGridDataCacheTool:BaseGannDataCacheTool
    {
        public override DrawingType Type { get { return DrawingType.GannGridExtention; } }

        public GannGridDataCacheTool()
        {
            InitPoints(2);
        }

        public override int MaxPointsCount { get { return 2; } }

        public override int MinPointsCount { get { return 2; } }
    }
}
