/*
 * Menu command that hands every tool on the chart to the renderer's ChangeLockStateAllTools. It is
 * shown only when at least one non-null tool exists. It has no undo support.
 */
using My = TradingPlatform.PresentationLayer.Plugins.My;
using System.Linq;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.BusinessLayer.Chart.Session_Tools;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.My;


namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands.Drawings
{
    public class SetLockDrawingsChartCommand : IChartCommand
    {
        private Chart chart;

        public SetLockDrawingsChartCommand(Chart chart)
        {
            this.chart = chart;
        }

        public bool Visible =>
            chart?.ToolsRenderer?.AllTools.Any(a => a != null) == true;

        public bool Enabled => true;

        public string VisualName => My.Resources.ChartToolbarResources.LockDrawingsLabel;

        public void Execute()
        {
            // After Dispose, chart is null and this call is skipped.
            chart?.ToolsRenderer.ChangeLockStateAllTools();
        }

        public void Dispose()
        {
            chart = null;
        }
    }
}
