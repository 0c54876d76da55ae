/*
 * Gives the base multi-removal command a fixed array of tool views to remove. It is shown only for
 * a non-empty array. Its text puts the count between two parts: three tools give the removal
 * prefix, then 3, then the suffix.
 */
using System.Linq;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands.Drawings
{
    public class RemoveMultipleDrawingsChartCommand : BaseRemoveMultipleDrawingsChartCommand
    {
        private ToolView[] tools;

        public override bool Visible => tools?.Any() ?? false;

        public override string VisualName => Loc.RemoveDrawing + tools.Length + Loc.CopySelectedDrawings2;

        public RemoveMultipleDrawingsChartCommand(Chart chart, ToolView[] tools) : base(chart)
        {
            this.tools = tools;
        }

        protected override ToolView[] GetToolsToRemove() => tools;

        public override void Dispose()
        {
            base.Dispose();

            tools = null;
        }
    }
}
