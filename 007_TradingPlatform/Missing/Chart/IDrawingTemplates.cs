using TradingPlatform.BusinessLayer.Chart;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public interface IDrawingTemplates
    {
        void RenameTemplate(IChartObjectTemplate template);
        void DeleteTemplate(IChartObjectTemplate template);
    }
}
