/*
 * Command that opens the volume analysis settings for a chart, optionally for one settings group,
 * after pointing the general settings at the chart's current symbol.
 */
using System.Reflection;
using TradingPlatform.PresentationLayer.Commands.Base;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands.VolumeAnalysis
{
    [Obfuscation(Exclude = true)]
    public class OpenVolumeAnalysisSettingsChartCommand : IChartCommand
    {
        private TradingPlatform.PresentationLayer.Renderers.Chart.Chart chart;
        private readonly string group;

        public OpenVolumeAnalysisSettingsChartCommand(TradingPlatform.PresentationLayer.Renderers.Chart.Chart chart, string group = null)
        {
            this.chart = chart;
            this.group = group;
        }

        public bool Visible => true;

        public bool Enabled => chart != null;

        public string VisualName => ChartStrings.OpenVolumeAnalysisSettings();

        public void Execute()
        {
            // The symbol is copied before the request is raised, so the settings that open show
            // the chart's current symbol.
            chart.VolumeAnalysisRenderersSet.GeneralSettings.CurrentSymbol = chart.Model.Symbol;

            // The group given at construction, or null, is passed through unchanged.
            chart.CallVASettingsRequested(group);
        }

        public void Dispose() => chart = null;
    }
}
