/*
 * Asks the chart to refresh, passing a forceReload choice fixed at construction. The same choice
 * selects which of two display names the menu shows. The command is enabled only while the chart
 * reports that a refresh is allowed.
 */
using System;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands.General
{
    public class RefreshChartCommand : IChartCommand, IDisposable
    {
        private Chart chart;
        /// <summary>
        /// Readonly, so for any one instance the label and the action always agree.
        /// </summary>
        private readonly bool forceReload;
        public bool Visible
        {
            get
            {
                return chart != null;
            }
        }
        public bool Enabled
        {
            get
            {
                Chart chart = this.chart;
                return chart != null && chart.IsRefreshAllowed;
            }
        }
        public string VisualName
        {
            get
            {
                if (!forceReload)
                {
                    return g.qf.낤낡();
                }
                return g.qf.낤낲();
            }
        }
        public RefreshChartCommand(Chart chart, bool forceReload)
        {
            this.chart = chart;
            this.forceReload = forceReload;
        }
        public void Execute()
        {
            chart.OnRefreshChartCommand(forceReload);
        }
        public void Dispose()
        {
            chart = null;
        }
    }
}
