/*
 * Sets the bar selector's AllowBarSelection to a value fixed at construction, then reports the
 * resulting setting through the chart's time-and-sales notification. Because it assigns rather
 * than flips, running it twice leaves the same state, and it offers no undo.
 */
using System;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands.General
{
    public class ShowBarSelectorChartCommand : IChartCommand, IDisposable, ICheckable
    {
        private Chart chart;
        private readonly bool value;
        public bool IsActive
        {
            get
            {
                bool? allowBarSelection = chart?.barSelectorRenderer?.AllowBarSelection;
                return allowBarSelection.GetValueOrDefault();
            }
        }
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
                return g.qf.낤낢();
            }
        }
        public ShowBarSelectorChartCommand(Chart chart, bool value)
        {
            this.chart = chart;
            this.value = value;
        }
        public void Execute()
        {
            chart.barSelectorRenderer.AllowBarSelection = value;
            // Passes the value read back from the renderer rather than the field.
            chart.CallOnTimeAndSalesAllowBarSelectChanged(chart.barSelectorRenderer.AllowBarSelection);
        }
        public void Dispose()
        {
            chart = null;
        }
    }
}
