// Chart centre (h/chartD): the view of the week's POC line (WeekPOCLineDataCacheTool), absent from the repository:
// the POC line's view, which draws it.
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    internal class WeekPOCLineToolView : POCLineToolView
    {
        public WeekPOCLineToolView(DataCacheTool dataCacheTool)
            : base(dataCacheTool)
        {
        }
    }
}
