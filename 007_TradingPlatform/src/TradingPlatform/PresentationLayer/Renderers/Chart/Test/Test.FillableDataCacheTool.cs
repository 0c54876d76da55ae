/*
 * Test tool built on FillableDataCacheTool with exactly seven anchor points: the constructor
 * creates seven, and both point limits return seven.
 */
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.PresentationLayer.Renderers.Chart;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.Test
{
    class TestFillableDataCacheTool : FillableDataCacheTool
    {
        public override DrawingType Type { get { return DrawingType.TestFillableDataCacheTool; } }

        public TestFillableDataCacheTool()
        {
            InitPoints(7);
        }

        public override int MaxPointsCount { get { return 7; } }

        public override int MinPointsCount { get { return 7; } }
    }
}
