/*
 * Toggles the price-scale grid by inverting ScaleGridVisibility on the chart's
 * priceScaleRendererSettings. The checkmark reads that same flag. Undo and Redo rerun Execute,
 * since a double inversion returns the flag to its earlier value.
 */
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands.General.View
{
    public class ShowGridPriceChartCommand : IChartCommand, IUndoRedo, ICheckable
    {
        private Chart chart;

        public ShowGridPriceChartCommand(Chart chart)
        {
            this.chart = chart;
        }

        #region IChartCommand Members

        public bool IsActive => chart?.priceScaleRendererSettings?.ScaleGridVisibility ?? false;

        public bool Visible => chart?.priceScaleRendererSettings != null;

        /// <summary>
        /// Enabled needs only the chart, while Visible also needs the price-scale settings that
        /// Execute dereferences without a check.
        /// </summary>
        public bool Enabled => chart != null;

        public string VisualName => "Show grid";

        public void Execute()
        {
            // Works on the live settings object, so every command for this chart sees the change
            // at once.
            chart.priceScaleRendererSettings.ScaleGridVisibility = !chart.priceScaleRendererSettings.ScaleGridVisibility;
        }

        #endregion IChartCommand Members

        #region IUndoRedo Members

        public bool CanUndo()
        {
            return chart != null && !chart.GoingToDispose;
        }

        /// <summary>
        /// Example: the grid is on, Execute turns it off, and Undo turns it back on.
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
        /// Clearing the chart makes CanUndo and CanRedo return false, so the history stops
        /// replaying this toggle.
        /// </summary>
        public void Dispose()
        {
            this.chart = null;
        }

        #endregion IDisposable Members
    }
}
