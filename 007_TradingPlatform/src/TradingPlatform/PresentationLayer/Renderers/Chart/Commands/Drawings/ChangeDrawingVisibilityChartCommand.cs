/*
 * Flips the visibility of a single tool view and cannot be undone. The command is shown and
 * enabled only when the view has an underlying drawing of a known type, and IsActive reports the
 * view's current visibility for a checked menu state.
 */
using TradingPlatform.BusinessLayer.Chart;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands.Drawings
{
    public class ChangeDrawingVisibilityChartCommand : IChartCommand
    {
        private ToolView toolView;

        public bool IsActive => toolView != null && toolView.Visible;

        public ChangeDrawingVisibilityChartCommand(ToolView toolView)
        {
            this.toolView = toolView;
        }

        public bool Visible => toolView != null && toolView.dataCacheTool != null && toolView.dataCacheTool.Type != DrawingType.Unknown;

        public bool Enabled => toolView != null && toolView.dataCacheTool != null && toolView.dataCacheTool.Type != DrawingType.Unknown;

        public string VisualName => $"{Loc.Visible}...";

        public void Dispose()
        {
            toolView = null;
        }

        public void Execute()
        {
            toolView.Visible = !toolView.Visible;
        }
    }
}
