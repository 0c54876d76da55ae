using TradingPlatform.BusinessLayer.Chart;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>The drawing tools' templates and defaults, grouped by drawing type (its tool-side members are in Missing/Renderers/Chart/DrawingTemplates.Tools.cs).</summary>
    public partial class DrawingTemplates : ChartObjectTemplatesStore
    {
        public static DrawingTemplates Instance { get; } = new DrawingTemplates();

        public DrawingTemplate[] GetTemplates(DrawingType type) => this.GetTemplates(type.ToString());
    }
}
