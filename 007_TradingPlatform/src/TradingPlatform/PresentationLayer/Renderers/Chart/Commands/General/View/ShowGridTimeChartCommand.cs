/*
 * Toggles the time-scale grid by inverting ScaleGridVisibility on the chart's
 * timeScaleRendererSettings. The checkmark reads that same flag. Undo and Redo rerun Execute
 * because inverting twice restores the flag.
 */
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands.General.View
{
    public class ShowGridTimeChartCommand : IChartCommand, IUndoRedo, ICheckable
    {
        private Chart chart;

        public ShowGridTimeChartCommand(Chart chart)
        {
            this.chart = chart;
        }

        #region IChartCommand Members

        public bool IsActive => chart?.timeScaleRendererSettings?.ScaleGridVisibility ?? false;

        public bool Visible => chart?.timeScaleRendererSettings != null;

        /// <summary>
        /// Enabled checks only the chart, but Execute also needs timeScaleRendererSettings, which
        /// Visible checks.
        /// </summary>
        public bool Enabled => chart != null;

        public string VisualName => "Show grid";

        public void Execute()
        {
            // Changes shared settings in place, not a copy held by this command.
            chart.timeScaleRendererSettings.ScaleGridVisibility = !chart.timeScaleRendererSettings.ScaleGridVisibility;
        }

        #endregion IChartCommand Members

        #region IUndoRedo Members

        public bool CanUndo()
        {
            return chart != null && !chart.GoingToDispose;
        }

        /// <summary>
        /// Example: the grid is hidden, Execute shows it, and Undo hides it again.
        /// </summary>
        public void Undo()
        {
            Execute();
        }

        public bool CanRedo()
        {
            return chart != null && !chart.GoingToDispose;
        }

        public void Redo()
        {
            Execute();
        }

        #endregion IUndoRedo Members

        #region IDisposable Members

        /// <summary>
        /// After this, CanUndo and CanRedo return false for this entry.
        /// </summary>
        public void Dispose()
        {
            this.chart = null;
        }

        #endregion IDisposable Members
    }
}
