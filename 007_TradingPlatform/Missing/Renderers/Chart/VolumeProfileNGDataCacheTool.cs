// Chart centre: the drawing the tool factory (DataCacheTool.Create) makes for DrawingType.VolumeProfileToolNG; absent from
// the repository. It holds what every drawing holds (its two anchor points, line, symbol and settings) under its type.
using TradingPlatform.BusinessLayer.Chart;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    internal class VolumeProfileNGDataCacheTool : DataCacheTool
    {
        public override DrawingType Type => DrawingType.VolumeProfileToolNG;

        public VolumeProfileNGDataCacheTool()
        {
            InitPoints(2);
        }

        public override int MinPointsCount => 2;

        public override int MaxPointsCount => 2;
    }
}
