/*
 * Toggles the order book on a DOM surface chart. The constructor keeps the chart only if it is a
 * DomSurfaceChart. On any other chart, every status property and both history checks return false.
 * Undo and Redo invert ShowOrderBook again by calling Execute.
 */
using TradingPlatform.PresentationLayer.Renderers.Chart.DomSurface;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands.General.View
{
    public class ShowOrderBookChartCommand : IChartCommand, IUndoRedo, ICheckable
    {
        private DomSurfaceChart domSurfaceChart;

        public ShowOrderBookChartCommand(Chart chart)
        {
            // The as cast yields null for any other chart type, which hides and disables the
            // command there.
            this.domSurfaceChart = chart as DomSurfaceChart;
        }

        #region IChartCommand Members

        public bool IsActive => domSurfaceChart?.ShowOrderBook ?? false;

        public bool Visible => domSurfaceChart != null;

        public bool Enabled => domSurfaceChart != null;

        public string VisualName => "Show order book";

        public void Execute()
        {
            // Example: the book is shown, Execute hides it, and Undo shows it again.
            domSurfaceChart.ShowOrderBook = !domSurfaceChart.ShowOrderBook;
        }

        #endregion IChartCommand Members

        #region IUndoRedo Members

        public bool CanUndo()
        {
            // Reads the disposal flag on the DOM surface chart itself, because no plain Chart
            // reference is kept.
            return domSurfaceChart != null && !domSurfaceChart.GoingToDispose;
        }

        public void Undo()
        {
            Execute();
        }

        public bool CanRedo()
        {
            return domSurfaceChart != null && !domSurfaceChart.GoingToDispose;
        }

        public void Redo()
        {
            Execute();
        }

        #endregion IUndoRedo Members

        #region IDisposable Members

        /// <summary>
        /// Clearing the only reference makes CanUndo, CanRedo and the status properties false.
        /// </summary>
        public void Dispose()
        {
            this.domSurfaceChart = null;
        }

        #endregion IDisposable Members
    }
}
