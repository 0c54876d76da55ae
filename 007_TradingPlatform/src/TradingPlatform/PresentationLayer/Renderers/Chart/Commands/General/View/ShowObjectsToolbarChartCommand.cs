/*
 * Toggles the chart's objects toolbar without keeping any state here. IsActive asks the chart for
 * the toolbar's status on each read, and Execute sends the chart a show request. Undo and Redo
 * send that same request again.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands.General.View
{
    public class ShowObjectsToolbarChartCommand : IChartCommand, IUndoRedo, ICheckable
    {
        private Chart chart;

        public ShowObjectsToolbarChartCommand(Chart chart)
        {
            this.chart = chart;
        }

        #region IChartCommand Members

        /// <summary>
        /// The chart is queried on every read, so the checkmark follows what the chart reports, not
        /// a cached value.
        /// </summary>
        public bool IsActive => chart?.CallShowObjectsToollbarStatusRequested() ?? false;

        public bool Visible => chart != null;

        public bool Enabled => chart != null;

        public string VisualName => "Show objects toolbar";

        public void Execute()
        {
            // Needs a non-null chart, which Enabled guarantees only until Dispose runs.
            chart.CallShowObjectsToolbarRequested();
        }

        #endregion IChartCommand Members

        #region IUndoRedo Members

        public bool CanUndo()
        {
            return chart != null && !chart.GoingToDispose;
        }

        public void Undo()
        {
            // This issues the same request as Execute.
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
        /// After this, CanUndo and CanRedo return false and every status property reports false.
        /// </summary>
        public void Dispose()
        {
            this.chart = null;
        }

        #endregion IDisposable Members
    }
}
