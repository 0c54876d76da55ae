using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public partial class DrawingTemplates
    {
        /// <summary>Keeps the tool's settings as a template of its drawing type.</summary>
        public DrawingTemplate SaveAsTemplate(DataCacheTool tool) => tool == null ? null : this.SaveAsTemplate(tool.Type.ToString(), tool);

        /// <summary>The template's settings go to the tool; the chart (where given) is redrawn.</summary>
        public void ApplyTemplate(IChartObjectTemplate template, ICustomizable tool, Chart chart)
        {
            this.ApplyTemplate(template, tool);
            chart?.RedrawBuffer();
        }
    }
}
