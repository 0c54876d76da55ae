using TradingPlatform.PresentationLayer.Renderers;
using TradingPlatform.PresentationLayer.Renderers.Chart;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.Drawings;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands.Drawings
{
    /// <summary>
    /// The built-in command for toggling the clone drawing objects mode in the chart.
    /// </summary>
    /// <remarks>
    /// Class constructor.
    /// </remarks>
    /// <param name="chart">The chart to directed the command to.</param>
    public class ToggleCloneDrawingChartCommand(Chart chart) : ILongRunningChartCommand
    {
        /// <summary>
        /// Set to null by Dispose; Visible, Enabled, CanUndo and CanRedo then report false. Execute
        /// and CancelExecuting dereference it and so must not run after disposal.
        /// </summary>
        private Chart chart = chart;
        #region Properties
        /// <summary>
        /// Returns true if the command is attached to a chart.
        /// </summary>
        public bool Visible => chart is not null;
        /// <summary>
        /// Returns true if the command is attached to a chart.
        /// </summary>
        public bool Enabled => chart is not null;
        /// <summary>
        /// The command's user visible name.
        /// </summary>
        public string VisualName => "Clone";
        /// <summary>
        /// The command's unique identification key.
        /// </summary>
        public object Key => GetType();

        #endregion
        /// <summary>
        /// Executes the command.
        /// </summary>
        public void Execute() => chart.ToolsRenderer.CloneMode = !chart.ToolsRenderer.CloneMode;
        /// <summary>
        /// Called when a user tries to cancel a long running command.
        /// </summary>
        /// <param name="reason">The reason for the cancellation to be called.</param>
        /// <returns>Returns true if the command execution should be cancelled, false - otherwise.</returns>
        public bool CancelExecuting(CancelReason reason)
        {
            // Cancelling always turns clone mode off rather than flipping it, so a cancel never
            // turns it on.
            chart.ToolsRenderer.CloneMode = false;

            return true;
        }
        /// <summary>
        /// Returns true if the command can perform the "undo" operation
        /// </summary>
        /// <returns>Returns true if the command can perform the "undo" operation; otherwise - false.</returns>
        public bool CanUndo() => !(chart?.GoingToDispose ?? true);
        /// <summary>
        /// Performs the "undo" operation.
        /// </summary>
        public void Undo() => Execute();
        /// <summary>
        /// Returns true if the command can perform the redo operation.
        /// </summary>
        /// <returns>Returns true if the command can perform the redo operation; otherwise - false.</returns>
        public bool CanRedo() => !(chart?.GoingToDispose ?? true);
        /// <summary>
        /// Performs the redo operation.
        /// </summary>
        public void Redo() => Execute();

        public void Dispose() => chart = null;
    }
}
