/*
 * A menu item that is always visible, is enabled only while it holds a chart, and on execution
 * asks the chart to raise its symbol-change request; it keeps no undo state.
 */
using System;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands.General
{
    public class OpenSymbolLookupChartCommand : IChartCommand, IDisposable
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
                return g.qf.낤났();
            }
        }
        public OpenSymbolLookupChartCommand(Chart chart)
        {
            this.chart = chart;
        }
        public void Execute()
        {
            // After Dispose the chart is null and this call does nothing.
            chart?.CallSymbolChangingRequested();
        }
        public void Dispose()
        {
            chart = null;
        }
    }
}
