/*
 * Toggles the lock state of the hovered and selected tools across all chart windows through the
 * tools renderer. IsActive shows as checked only when every such tool is locked. The command is
 * shown only when at least one tool is hovered or selected.
 */
using System.Linq;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands.Drawings
{
    public class LockSelectedDrawingsChartCommand : IChartCommand, ICheckable
    {
        private Chart chart;

        public bool IsActive => chart?.AllWindowsHoverAndSelectedTools?.All(a => a.Locked) ?? false;

        public LockSelectedDrawingsChartCommand(Chart chart)
        {
            this.chart = chart;
        }

        public bool Visible => chart?.AllWindowsHoverAndSelectedTools?.Any() ?? false;

        public bool Enabled => chart != null;

        public string VisualName
        {
            get
            {
                // Example: four tools give the multi-drawing text with 4 inserted; one tool or
                // none give the single text.
                var count = chart?.AllWindowsHoverAndSelectedTools?.Count ?? 0;
                if (count > 1)
                    return $"{Loc.UnlockDrawings1}{count}{Loc.CopySelectedDrawings2}";

                return Loc.UnlockDrawingInner;
            }
        }

        public void Execute()
        {
            chart?.ToolsRenderer.ChangeLockStateSelectedTools();
        }

        public void Dispose()
        {
            chart = null;
        }
    }
}
