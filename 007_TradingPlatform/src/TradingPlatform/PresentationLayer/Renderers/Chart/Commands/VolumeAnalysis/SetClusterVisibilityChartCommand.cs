/*
 * Checkable, undoable command that sets the cluster visibility of a chart's volume analysis
 * renderers. It uses a fixed value given at construction or, when none is given, toggles the
 * current state. Undo and Redo reuse the same setter, and every member reads the chart field that
 * Dispose clears.
 */
using System.Reflection;
using TradingPlatform.PresentationLayer.Commands.Base;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands.VolumeAnalysis
{
    [Obfuscation(Exclude = true)]
    public class SetClusterVisibilityChartCommand : IChartCommand, ICheckable, IUndoRedo
    {
        private TradingPlatform.PresentationLayer.Renderers.Chart.Chart chart;
        private readonly bool? visibility;

        public SetClusterVisibilityChartCommand(TradingPlatform.PresentationLayer.Renderers.Chart.Chart chart, bool? visibility = null)
        {
            this.chart = chart;
            this.visibility = visibility;
        }

        public bool IsActive => chart?.VolumeAnalysisRenderersSet?.ClusterVisible ?? false;

        public bool Visible
        {
            get
            {
                // Hidden for DOM surface and TPO charts, and after disposal.
                return chart is not null and not TradingPlatform.PresentationLayer.Renderers.Chart.DomSurface.DomSurfaceChart and not TPO.TPOChart;
            }
        }

        public bool Enabled => chart != null;

        public string VisualName => ChartStrings.ClusterVisibility();

        public void Execute() => this.SetVisibility(this.visibility == null ? !chart.VolumeAnalysisRenderersSet.ClusterVisible : this.visibility.Value);

        private void SetVisibility(bool visibility) =>
            chart.VolumeAnalysisRenderersSet.ClusterVisible = visibility;

        public bool CanUndo() => chart is { GoingToDispose: false };
        /// <summary>
        /// A toggling command flips the current state again. A fixed one writes the opposite value,
        /// so with true Undo hides clusters even if they were already shown before Execute.
        /// </summary>
        public void Undo() => SetVisibility(this.visibility == null ? !chart.VolumeAnalysisRenderersSet.ClusterVisible : !this.visibility.Value);

        public bool CanRedo() => chart is { GoingToDispose: false };
        public void Redo() => this.Execute();

        public void Dispose() => chart = null;
    }
}
