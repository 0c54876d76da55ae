/*
 * A chart menu item, shown and enabled only while it holds a chart, that asks the chart to raise
 * its object manager request; it keeps no undo state.
 */
using System;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands.General
{
    public class ShowObjectsManagerChartCommand : IChartCommand, IDisposable
    {
        /// <summary>
        /// Dispose clears this, which hides and disables the command.
        /// </summary>
        private Chart chart;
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
                return chart != null;
            }
        }
        public string VisualName
        {
            get
            {
                return g.qf.낤낶();
            }
        }
        public ShowObjectsManagerChartCommand(Chart chart)
        {
            this.chart = chart;
        }
        public void Execute()
        {
            chart.CallObjectManagerRequested();
        }
        public void Dispose()
        {
            chart = null;
        }
    }
}
