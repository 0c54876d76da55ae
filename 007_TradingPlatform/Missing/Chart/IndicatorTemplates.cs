// Chart centre: the indicators' templates the indicator plates' menu offers (save, list, apply, rename,
// delete), written from that menu: a store of chart object templates grouped by the indicator's name.
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.Chart;

namespace 난
{
    internal sealed class 난넅 : ChartObjectTemplatesStore, 너.너냃
    {
        public static 난넅 Instance { get; } = new 난넅();

        private static string GroupOf(ChartIndicatorRenderer renderer) => renderer?.Indicator?.Name ?? string.Empty;

        /// <summary>Keeps the renderer's settings as a new template of its indicator.</summary>
        public DrawingTemplate 낭(ChartIndicatorRenderer renderer) => this.SaveAsTemplate(GroupOf(renderer), renderer);

        /// <summary>The templates of the renderer's indicator.</summary>
        public DrawingTemplate[] 낿(ChartIndicatorRenderer renderer) => this.GetTemplates(GroupOf(renderer));

        void 너.너냃.낿(IChartObjectTemplate template, ICustomizable obj, Chart chart) => this.ApplyTemplate(template, obj);

        void 너.너냃.낿(IChartObjectTemplate template) => this.RenameTemplate(template);

        void 너.너냃.낒(IChartObjectTemplate template) => this.DeleteTemplate(template);
    }
}

namespace 너
{
    /// <summary>What the indicator plates' menu does with a chart object template: apply it to an object, rename, delete.</summary>
    internal interface 너냃
    {
        void 낿(IChartObjectTemplate template, ICustomizable obj, Chart chart);

        void 낿(IChartObjectTemplate template);

        void 낒(IChartObjectTemplate template);
    }
}
