/*
 * Removal command whose candidates are every tool held by the chart's tools renderer, with locked
 * tools going through the base class's confirmation rules.
 */
using My = TradingPlatform.PresentationLayer.Plugins.My;
using System.Linq;
using TradingPlatform.PresentationLayer.Plugins;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands.Drawings
{
    public class RemoveAllDrawingsChartCommand : BaseRemoveMultipleDrawingsChartCommand
    {
        /// <summary>
        /// This is false when the chart or renderer is null, or when every entry is null.
        /// </summary>
        public override bool Visible =>
            Chart?.ToolsRenderer?.AllTools.Any(a => a != null) == true;

        public override string VisualName => My.Resources.ChartToolbarResources.RemoveAllDrawingsLabel;

        public RemoveAllDrawingsChartCommand(Chart chart) : base(chart) { }

        protected override ToolView[] GetToolsToRemove()
        {
            return Chart.ToolsRenderer.AllTools.ToArray();
        }
    }
}
