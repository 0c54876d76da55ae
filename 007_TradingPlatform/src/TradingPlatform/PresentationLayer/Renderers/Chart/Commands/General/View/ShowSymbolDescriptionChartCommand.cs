/*
 * Toggles the visibility of the renderer that draws the symbol description on the chart. Every
 * status property reads that renderer through null-conditional access. Execute flips its Visible
 * flag, and Undo and Redo flip it back by calling Execute again.
 */
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands.General.View
{
    public class ShowSymbolDescriptionChartCommand : IChartCommand, IUndoRedo, ICheckable
    {
        private Chart chart;

        public ShowSymbolDescriptionChartCommand(Chart chart)
        {
            this.chart = chart;
        }

        #region IChartCommand Members

        /// <summary>
        /// False when the chart or its description renderer is null.
        /// </summary>
        public bool IsActive => chart?.SymbolDescOnChartRenderer?.Visible ?? false;

        /// <summary>
        /// Visibility and enablement follow the description renderer that Execute toggles.
        /// </summary>
        public bool Visible => chart?.SymbolDescOnChartRenderer != null;

        public bool Enabled => chart?.SymbolDescOnChartRenderer != null;

        public string VisualName => "Show description";

        public void Execute()
        {
            // Reads the renderer from the chart on each call, without a null check.
            chart.SymbolDescOnChartRenderer.Visible = !chart.SymbolDescOnChartRenderer.Visible;
        }

        #endregion IChartCommand Members

        #region IUndoRedo Members

        public bool CanUndo()
        {
            return chart != null && !chart.GoingToDispose;
        }

        public void Undo()
        {
            // Example: the description is shown, Execute hides it, and Undo shows it again.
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
        /// With the chart cleared, CanUndo and CanRedo return false and the status properties
        /// report false.
        /// </summary>
        public void Dispose()
        {
            this.chart = null;
        }

        #endregion IDisposable Members
    }
}
