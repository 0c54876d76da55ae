/*
 * A menu item that is always visible and, while it still holds a chart, asks that chart to raise
 * its settings request with a fixed argument; it keeps no undo state.
 */
using System;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands.General
{
    public class OpenChartSettingsCommand : IChartCommand, IDisposable
    {
        private Chart chart;
        public bool Visible
        {
            get
            {
                return true;
            }
        }
        public bool Enabled
        {
            get
            {
                return chart != null;
            }
        }
        public string VisualName
        {
            get
            {
                return g.qf.냶냪();
            }
        }
        public OpenChartSettingsCommand(Chart chart)
        {
            this.chart = chart;
        }
        public void Execute()
        {
            // The null-conditional call turns Execute into a no-op once Dispose has cleared the
            // chart.
            chart?.CallSettingsRequested(g.qf.낤낵());
        }
        public void Dispose()
        {
            chart = null;
        }
    }
}
