/*
 * Checkable, undoable command that sets a chart's right profile visibility to a fixed value given
 * at construction or, with null, toggles it. Unlike the cluster and time commands it is offered on
 * TPO charts too; only DOM surface charts hide it.
 */
using System.Reflection;
using TradingPlatform.PresentationLayer.Commands.Base;
using TradingPlatform.PresentationLayer.Renderers.Chart.DomSurface;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands.VolumeAnalysis
{
    [Obfuscation(Exclude = true)]
    public class SetRightProfileVisibilityChartCommand : IChartCommand, ICheckable, IUndoRedo
    {
        private TradingPlatform.PresentationLayer.Renderers.Chart.Chart chart;
        private readonly bool? visibility;

        public SetRightProfileVisibilityChartCommand(TradingPlatform.PresentationLayer.Renderers.Chart.Chart chart, bool? visibility = null)
        {
            this.chart = chart;
            this.visibility = visibility;
        }

        public bool IsActive => chart?.VolumeAnalysisRenderersSet?.RightProfileVisible ?? false;

        public bool Visible => chart is not null and not DomSurfaceChart;

        public bool Enabled => chart != null;

        public string VisualName => ChartStrings.RightProfileVisibility();

        /// <summary>
        /// Example: built with null while the profile is shown, Execute hides it and Redo shows it
        /// again.
        /// </summary>
        public void Execute() => this.SetVisibility(this.visibility == null ? !chart.VolumeAnalysisRenderersSet.RightProfileVisible : this.visibility.Value);

        private void SetVisibility(bool visibility) =>
            chart.VolumeAnalysisRenderersSet.RightProfileVisible = visibility;

        public bool CanUndo() => chart is { GoingToDispose: false };
        /// <summary>
        /// With a fixed value, Undo writes its opposite regardless of the state before Execute.
        /// </summary>
        public void Undo() => SetVisibility(this.visibility == null ? !chart.VolumeAnalysisRenderersSet.RightProfileVisible : !this.visibility.Value);

        public bool CanRedo() => chart is { GoingToDispose: false };
        public void Redo() => this.Execute();

        public void Dispose() => chart = null;
    }
}
