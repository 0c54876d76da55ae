/*
 * Removal command for the selected drawings, or for the hovered drawings when nothing is selected.
 * The menu label shows how many drawings are affected.
 */
using My = TradingPlatform.PresentationLayer.Plugins.My;
using System.Linq;
using TradingPlatform.PresentationLayer.Plugins;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands.Drawings
{
    public class RemoveSelectedDrawingsChartCommand : BaseRemoveMultipleDrawingsChartCommand
    {
        public override bool Visible
        {
            get
            {
                // A disposed or missing chart hides the command.
                if (Chart == null) return false;
                return Chart.AllWindowsHoverAndSelectedTools.Any();
            }
        }

        public override string VisualName 
        { 
            get 
            {
                // For one or zero tools the singular label is used. For a count of 3 the text is
                // RemoveSelectedDrawingsLabel, then "3", then RemoveSelectedDrawingsLabel2.
                if (Chart.AllWindowsHoverAndSelectedTools.Count <= 1)
                    return My.Resources.ChartToolbarResources.RemoveSelectedDrawingLabel;
                else
                    return My.Resources.ChartToolbarResources.RemoveSelectedDrawingsLabel + Chart.AllWindowsHoverAndSelectedTools.Count.ToString() + My.Resources.ChartToolbarResources.RemoveSelectedDrawingsLabel2;
            }
        }

        public RemoveSelectedDrawingsChartCommand(Chart chart) : base(chart) { }
        protected override ToolView[] GetToolsToRemove()
        {
			// Selection takes precedence over hover. If two tools are Selected and one is Hovered,
			// only the two selected ones are returned. If none are Selected, every Hovered tool is
			// returned. Null entries are skipped.
			SelectionState selectionState = Chart.ToolsRenderer.AllTools.Any(a => a != null && a.Selection.CurrentState == SelectionState.Selected) ? SelectionState.Selected : SelectionState.Hovered;
			return Chart.ToolsRenderer.AllTools.Where(a => a != null && a.Selection.CurrentState == selectionState).ToArray();
        }

    }
}
