// Chart centre: the view of the VIP analysis drawing (VIPAnalysisDataCacheTool), absent from the repository:
// the week POC line's view; a hidden analysis draws nothing and takes no mouse.
using System.Drawing;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public class VIPAnalysisLineToolView : WeekPOCLineToolView
    {
        public VIPAnalysisLineToolView(DataCacheTool dataCacheTool)
            : base(dataCacheTool)
        {
        }

        public override string Title => ChartStrings.VipAnalysis();

        public override void Draw(Graphics gr, ChartWindow ww, ChartRendererDrawingAdvancedParams param)
        {
            if (this.dataCacheTool == null || this.dataCacheTool.IsHidden)
                return;
            base.Draw(gr, ww, param);
        }

        public override bool IsSelectCheck(int x, int y, Rectangle screenRect)
            => this.dataCacheTool != null && !this.dataCacheTool.IsHidden && base.IsSelectCheck(x, y, screenRect);
    }
}
