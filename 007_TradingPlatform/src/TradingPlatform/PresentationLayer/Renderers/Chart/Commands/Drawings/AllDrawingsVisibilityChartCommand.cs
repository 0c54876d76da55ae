/*
 * Toggles the visibility of all drawings on a chart through its tools renderer, and clears the
 * selection of any selected tools on each toggle. Because the action is a pure toggle, Undo and
 * Redo just run Execute again. Undo and redo are allowed only while the chart is set and not about
 * to be disposed.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands.Drawings
{
    public class AllDrawingsVisibilityChartCommand : IChartCommand, IUndoRedo, ICheckable
    {
        private Chart chart;

        public AllDrawingsVisibilityChartCommand(Chart chart)
        {
            this.chart = chart;
        }

        public bool IsActive => chart.ToolsRenderer.Visible;

        public bool Visible => chart?.ToolsRenderer != null;

        /// <summary>
        /// Offered only when the chart has at least one tool.
        /// </summary>
        public bool Enabled => chart.ToolsRenderer.AllTools.Count > 0;

        public string VisualName => $"{Loc.ShowHide}...";

        public void Execute()
        {
            chart.ToolsRenderer.Visible = !chart.ToolsRenderer.Visible;
            foreach (var selectedTool in chart.ToolsRenderer.GetSelectedToolsList())
            {
                selectedTool.ResetSelection();
            }
        }

        public void Dispose()
        {
            chart = null;
        }

        public bool CanUndo()
        {
            // Gives false once Dispose has cleared the chart.
            return !chart?.GoingToDispose ?? false;
        }

        public void Undo()
        {
            Execute();
        }

        public bool CanRedo()
        {
            return !chart?.GoingToDispose ?? false;
        }

        public void Redo()
        {
            Execute();
        }
    }
}
