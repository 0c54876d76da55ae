/*
 * Toggles the visibility of the chart's end-of-bar renderer, the bar countdown. IsActive, Visible
 * and Enabled reach that renderer through null-conditional access, so they report false instead of
 * throwing when the chart or renderer is null. Undo and Redo both call Execute again, because
 * flipping a boolean twice restores it.
 */
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands.General.View
{
    public class ShowEndOfBarChartCommand : IChartCommand, IUndoRedo, ICheckable
    {
        private Chart chart;

        public ShowEndOfBarChartCommand(Chart chart)
        {
            this.chart = chart;
        }

        #region IChartCommand Members

        public bool IsActive => chart?.EndofBarRenderer?.Visible ?? false;

        /// <summary>
        /// Hidden on a DomSurfaceChart even when the renderer exists, while Enabled ignores the
        /// chart type and checks only the renderer.
        /// </summary>
        public bool Visible => chart?.EndofBarRenderer != null && !(chart is DomSurface.DomSurfaceChart);

        public bool Enabled => chart?.EndofBarRenderer != null;

        public string VisualName => "Show bar\'s countdown";

        public void Execute()
        {
            // Execute reads the renderer without a null check, so callers must honour Enabled
            // first.
            chart.EndofBarRenderer.Visible = !chart.EndofBarRenderer.Visible;
        }

        #endregion IChartCommand Members

        #region IUndoRedo Members

        public bool CanUndo()
        {
            return chart != null && !chart.GoingToDispose;
        }

        /// <summary>
        /// Example: the countdown is visible, Execute hides it, and Undo shows it again.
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
        /// With the reference cleared, CanUndo, CanRedo and every status property return false, so
        /// history stops reaching this chart.
        /// </summary>
        public void Dispose()
        {
            this.chart = null;
        }

        #endregion IDisposable Members
    }
}
