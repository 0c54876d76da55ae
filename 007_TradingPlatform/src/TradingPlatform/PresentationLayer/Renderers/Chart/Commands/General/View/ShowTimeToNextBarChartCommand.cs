/*
 * Toggles the renderer that shows the time left to the next bar. The command can be built from a
 * chart, which finds the renderer in its main window, or from the renderer alone. Visible, Enabled
 * and IsActive use only the renderer and the chart type. The history checks need a chart, so a
 * command built from the renderer alone never takes part in undo or redo.
 */
using System.Linq;
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands.General.View
{
    public class ShowTimeToNextBarChartCommand : IChartCommand, IUndoRedo, ICheckable
    {
        private Chart chart;
        /// <summary>
        /// Typed as the base renderer, because only its Visible flag is used.
        /// </summary>
        private ChartBaseRenderer renderer;

        /// <summary>
        /// False when no renderer is held.
        /// </summary>
        public bool IsActive => renderer?.Visible ?? false;

        public ShowTimeToNextBarChartCommand(Chart chart)
        {
            this.chart = chart;
            // First throws InvalidOperationException when no ChartTimeToNextBarRenderer exists, so
            // this path requires one to be registered. The chart must also be non-null.
            this.renderer = chart.windowsContainer.mainWindow.GetAllRenderers.First(a => a is ChartTimeToNextBarRenderer);
        }

        /// <summary>
        /// Leaves chart null, so CanUndo and CanRedo always return false and Visible depends only
        /// on the renderer.
        /// </summary>
        public ShowTimeToNextBarChartCommand(ChartBaseRenderer renderer)
        {
            this.renderer = renderer;
        }

        #region IChartCommand Members

        /// <summary>
        /// A null chart is not a DomSurfaceChart, so commands built from the renderer alone are
        /// visible whenever the renderer exists.
        /// </summary>
        public bool Visible => renderer != null && !(chart is DomSurface.DomSurfaceChart);

        public bool Enabled => renderer != null;

        public string VisualName => "Show bar time";

        public void Execute()
        {
            // Example: the bar time is visible, Execute hides it, and Undo shows it again.
            renderer.Visible = !renderer.Visible;
        }

        #endregion IChartCommand Members

        #region IUndoRedo Members

        public bool CanUndo()
        {
            // The chart is checked rather than the renderer, so this is false for the
            // renderer-only constructor.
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

        public void Dispose()
        {
            // Dropping the renderer makes Visible, Enabled and IsActive false.
            this.chart = null;
            this.renderer = null;
        }

        #endregion IDisposable Members
    }
}
