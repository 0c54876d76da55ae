/*
 * Toggles the visibility of the chart's quick order entry renderer. All status properties reach
 * the renderer through null-conditional access, so they report false when it or the chart is
 * absent. Undo and Redo call Execute again to invert the flag back.
 */
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands.General.View
{
    public class ShowQuickOrderEntryChartCommand : IChartCommand, IUndoRedo, ICheckable
    {
        private Chart chart;

        public ShowQuickOrderEntryChartCommand(Chart chart)
        {
            this.chart = chart;
        }


        #region IChartCommand Members

        public bool IsActive => chart?.QuickOERenderer?.Visible ?? false;

        /// <summary>
        /// Visible and Enabled both require the renderer that Execute dereferences.
        /// </summary>
        public bool Visible => chart?.QuickOERenderer != null;

        public bool Enabled => chart?.QuickOERenderer != null;

        public string VisualName => "Show quick order entry";

        public void Execute()
        {
            // The renderer is read from the chart on each call, so the toggle always acts on the
            // chart's current renderer.
            chart.QuickOERenderer.Visible = !chart.QuickOERenderer.Visible;
        }

        #endregion IChartCommand Members

        #region IUndoRedo Members

        public bool CanUndo()
        {
            return chart != null && !chart.GoingToDispose;
        }

        public void Undo()
        {
            // Example: the panel is hidden, Execute shows it, and Undo hides it again.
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
        /// Once cleared, CanUndo and CanRedo return false.
        /// </summary>
        public void Dispose()
        {
            this.chart = null;
        }

        #endregion IDisposable Members
    }
}
