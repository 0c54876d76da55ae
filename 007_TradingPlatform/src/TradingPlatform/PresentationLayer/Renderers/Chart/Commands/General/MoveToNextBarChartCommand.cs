/*
 * Shifts the chart's main window position by one step: Execute passes MainWindow.i1 plus one to
 * CheckAndSeti1, and Undo passes i1 minus one. Undo and Redo therefore apply relative offsets to
 * whatever i1 is at that moment rather than restoring a saved position.
 */
using System;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands.General
{
    public class MoveToNextBarChartCommand : IChartCommand, IDisposable, IUndoRedo
    {
        /// <summary>
        /// Dispose clears this, after which Visible, Enabled and both undo checks report false.
        /// </summary>
        private Chart chart;
        public bool Visible
        {
            get
            {
                return chart != null;
            }
        }
        public bool Enabled
        {
            get
            {
                return chart != null;
            }
        }
        public string VisualName
        {
            get
            {
                return g.qf.낤넑();
            }
        }
        public MoveToNextBarChartCommand(Chart chart)
        {
            this.chart = chart;
        }
        public void Execute()
        {
            ExecuteCommand(1.0);
        }
        /// <summary>
        /// Both directions read the current i1, so Undo brings back the earlier position only if
        /// nothing else moved i1 in between and CheckAndSeti1 accepted both values unchanged.
        /// </summary>
        private void ExecuteCommand(double value)
        {
            chart.CheckAndSeti1(chart.MainWindow.i1 + value);
        }
        public bool CanUndo()
        {
            Chart chart = this.chart;
            return chart != null && !chart.GoingToDispose;
        }
        public void Undo()
        {
            ExecuteCommand(-1.0);
        }
        public bool CanRedo()
        {
            Chart chart = this.chart;
            return chart != null && !chart.GoingToDispose;
        }
        public void Redo()
        {
            Execute();
        }
        public void Dispose()
        {
            chart = null;
        }
    }
}
