// Chart centre: the view the tool factory (ToolView.Create) makes for DrawingType.TradeList; absent from the
// repository. It draws as every tool view does (the lines between its points, its points and selection) under the
// drawing type's title.
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Renderers.Chart;

namespace AnalysisToolViews
{
    internal class TradeListToolView : ToolView
    {
        public TradeListToolView(DataCacheTool dataCacheTool)
            : base(dataCacheTool)
        {
        }

        public override string Title => DrawingType.TradeList.GetDescription();
    }
}
