/*
 * Toggles the ShowStopLoss flag on the chart's trading-tools renderer. The constructor finds that
 * renderer once by scanning the renderers of the chart's main window. Unlike the order and
 * position commands, CanUndo and CanRedo here also require that renderer, so a history entry is
 * refused when there is nothing to toggle. Undo and Redo invert the flag again through Execute.
 */
using CommandLine;
using System.Linq;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands.General.View
{
    internal class ShowStopLossChartCommand : IChartCommand, IUndoRedo, ICheckable
    {
        private Chart chart;
        /// <summary>
        /// Set only in the constructor and cleared by Dispose.
        /// </summary>
        private ChartTradingToolsRenderer chartTradingToolsRenderer;

        public ShowStopLossChartCommand(Chart chart)
        {
            this.chart = chart;
            // Requires a non-null chart, because the chart, its container and its main window are
            // dereferenced directly. FirstOrDefault takes the first ChartTradingToolsRenderer
            // found.
            this.chartTradingToolsRenderer = chart.windowsContainer.mainWindow.GetAllRenderers.FirstOrDefault(ro => ro is ChartTradingToolsRenderer).Cast<ChartTradingToolsRenderer>();
        }

        #region IChartCommand Members

        public bool IsActive => chartTradingToolsRenderer?.ShowStopLoss ?? false;

        public bool Visible => chartTradingToolsRenderer != null;

        public bool Enabled => chartTradingToolsRenderer != null;

        public string VisualName => "Show stop-loss";

        public void Execute()
        {
            // Example: stop-loss marks are shown, Execute hides them, and Undo shows them again.
            chartTradingToolsRenderer.ShowStopLoss = !chartTradingToolsRenderer.ShowStopLoss;
        }

        #endregion IChartCommand Members

        #region IUndoRedo Members

        public bool CanUndo()
        {
            // All three conditions must hold, including a captured renderer, before the history
            // replays Execute.
            return chart != null && !chart.GoingToDispose && chartTradingToolsRenderer != null;
        }

        public void Undo()
        {
            // This issues the same call as Execute, so a second toggle undoes the first.
            Execute();
        }

        public bool CanRedo()
        {
            return chart != null && !chart.GoingToDispose && chartTradingToolsRenderer != null;
        }

        public void Redo()
        {
            Execute();
        }

        #endregion IUndoRedo Members

        #region IDisposable Members

        /// <summary>
        /// After this, both history checks fail at the first condition.
        /// </summary>
        public void Dispose()
        {
            this.chart = null;
            this.chartTradingToolsRenderer = null;
        }

        #endregion IDisposable Members
    }
}
