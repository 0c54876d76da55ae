using System.Reflection;
using TradingPlatform.PresentationLayer.Commands.Base;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands.VolumeAnalysis
{
    [Obfuscation(Exclude = true)]
    public class ClusterMaxViewChartCommand : IChartCommand, ICheckable
    {
        private TradingPlatform.PresentationLayer.Renderers.Chart.Chart chart;

        /// <summary>
        /// Checked while the chart is out of max view (the cluster POC close-up), where the switch
        /// leads back to max view; false once the command is disposed.
        /// </summary>
        public bool IsActive => chart != null && !chart.IsClusterMaxView();

        public ClusterMaxViewChartCommand(TradingPlatform.PresentationLayer.Renderers.Chart.Chart chart)
        {
            this.chart = chart;
        }

        public bool Visible => chart != null;
        public bool Enabled => true;

        public string VisualName => ChartStrings.ClusterMaxView();

        public void Execute()
        {
            chart.ClusterMaxViewSwitch();
        }

        public void Dispose() => chart = null;
    }
}
