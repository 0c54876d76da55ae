using TradingPlatform.BusinessLayer.Chart;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>The drawing tools' template settings as the tools reach them (the same store as <see cref="DrawingTemplates"/>).</summary>
    public class Configuration
    {
        public static Configuration Instance { get; } = new Configuration();

        private static DrawingTemplates Templates => DrawingTemplates.Instance;

        /// <summary>The tool's settings become the default of its drawing type.</summary>
        public void UpdateDefaultTemplate(DataCacheTool tool) => Templates.SetDefault(tool.Type.ToString(), tool);

        /// <summary>Asks a name (the store's name window) and keeps the tool's settings under it.</summary>
        public void OpenNewTemplateWindow(DataCacheTool tool) => Templates.SaveAsTemplate(tool);

        public IChartObjectTemplate[] GetTemplates(DrawingType type) => Templates.GetTemplates(type);

        public void ApplyTemplate(IChartObjectTemplate template, DataCacheTool tool, Chart chart) => Templates.ApplyTemplate(template, tool, chart);

        public void RenameTemplate(IChartObjectTemplate template) => Templates.RenameTemplate(template);

        public void RemoveTemplate(IChartObjectTemplate template) => Templates.DeleteTemplate(template);
    }
}
