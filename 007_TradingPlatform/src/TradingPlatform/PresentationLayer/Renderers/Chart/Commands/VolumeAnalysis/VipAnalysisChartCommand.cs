/*
 * Checkable chart command tied to VIP analysis line tools. It counts as checked when the chart's
 * tools renderer holds at least one such tool whose data cache tool is visible.
 */
using System.Linq;
using System.Reflection;
using TradingPlatform.PresentationLayer.Commands.Base;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands.VolumeAnalysis
{
    [Obfuscation(Exclude = true)]
    public class VipAnalysisChartCommand : IChartCommand, ICheckable
    {
        TradingPlatform.PresentationLayer.Renderers.Chart.Chart chart;

        public VipAnalysisChartCommand(TradingPlatform.PresentationLayer.Renderers.Chart.Chart chart)
        {
            this.chart = chart;
        }

        public bool IsActive => chart.ToolsRenderer.AllTools.Count(static n => n is VIPAnalysisLineToolView { dataCacheTool: VIPAnalysisDataCacheTool { Visible: true } }) > 0;

        /// <summary>
        /// Visible and Enabled both follow IsActive, so the command is offered only while such a
        /// tool is shown.
        /// </summary>
        public bool Visible => IsActive;

        public bool Enabled => IsActive;

        public string VisualName => ChartStrings.VipAnalysis();

        public void Execute()
        {
            
        }

        public void Dispose() => chart = null;
    }
}
