// Chart centre: the drawing the tool factory (DataCacheTool.Create) makes for DrawingType.TreadLines; absent from
// the repository. It holds what every drawing holds (its two anchor points, line, symbol and settings) under its type.
using TradingPlatform.BusinessLayer.Chart;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    internal class TreadLinesDataCacheTool : DataCacheTool
    {
        public override DrawingType Type => DrawingType.TreadLines;

        public TreadLinesDataCacheTool()
        {
            InitPoints(2);
        }

        public override int MinPointsCount => 2;

        public override int MaxPointsCount => 2;
    }
}
