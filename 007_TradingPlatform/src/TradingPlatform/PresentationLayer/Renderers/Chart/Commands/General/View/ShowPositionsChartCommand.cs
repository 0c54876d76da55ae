/*
 * Toggles the ShowPositions flag on the chart's trading-tools renderer. The constructor finds that
 * renderer once by scanning every renderer of the chart's main window. The checkmark, Visible and
 * Enabled all read that renderer. The history checks read only the chart. Undo and Redo call
 * Execute again, inverting the flag back to its earlier value.
 */
using CommandLine;
using System.Linq;
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands.General.View
{
    public class ShowPositionsChartCommand : IChartCommand, IUndoRedo, ICheckable
    {
        private Chart chart;
        /// <summary>
        /// Holds the renderer found at construction. Only Dispose changes it.
        /// </summary>
        private ChartTradingToolsRenderer chartTradingToolsRenderer;

        public ShowPositionsChartCommand(Chart chart)
        {
            this.chart = chart;
            // Walks from the chart to its main window without null checks, so chart must be
            // non-null. FirstOrDefault selects the first ChartTradingToolsRenderer among the
            // renderers.
            this.chartTradingToolsRenderer = chart.windowsContainer.mainWindow.GetAllRenderers.FirstOrDefault(ro => ro is ChartTradingToolsRenderer).Cast<ChartTradingToolsRenderer>();
        }

        #region IChartCommand Members

        /// <summary>
        /// False when no renderer was captured.
        /// </summary>
        public bool IsActive => chartTradingToolsRenderer?.ShowPositions ?? false;

        public bool Visible => chartTradingToolsRenderer != null;

        public bool Enabled => chartTradingToolsRenderer != null;

        public string VisualName => "Show positions";

        public void Execute()
        {
            // Example: positions are visible, Execute hides them, and Redo after an Undo hides
            // them again.
            chartTradingToolsRenderer.ShowPositions = !chartTradingToolsRenderer.ShowPositions;
        }

        #endregion IChartCommand Members

        #region IUndoRedo Members

        public bool CanUndo()
        {
            // Only the chart and its disposal flag are tested here, not the renderer.
            return chart != null && !chart.GoingToDispose;
        }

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
        /// Clearing both references makes the history checks and the status properties return
        /// false.
        /// </summary>
        public void Dispose()
        {
            this.chart = null;
            this.chartTradingToolsRenderer = null;
        }

        #endregion IDisposable Members
    }
}
