/*
 * Checkable, undoable command that sets a chart's left profile visibility, either to the value
 * given at construction or, with null, to the opposite of the current state.
 */
using System.Reflection;
using TradingPlatform.PresentationLayer.Commands.Base;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands.VolumeAnalysis
{
    [Obfuscation(Exclude = true)]
    public class SetLeftProfileVisibilityChartCommand : IChartCommand, ICheckable, IUndoRedo
    {
        private TradingPlatform.PresentationLayer.Renderers.Chart.Chart chart;
        private readonly bool? visibility;

        public SetLeftProfileVisibilityChartCommand(TradingPlatform.PresentationLayer.Renderers.Chart.Chart chart, bool? visibility = null)
        {
            this.chart = chart;
            this.visibility = visibility;
        }

        public bool IsActive => chart?.VolumeAnalysisRenderersSet?.LeftProfileVisible ?? false;

        public bool Visible => chart != null;

        public bool Enabled => chart != null;

        public string VisualName => ChartStrings.LeftProfileVisibility();

        /// <summary>
        /// With null each call toggles; with true or false, repeated calls keep the same state.
        /// </summary>
        public void Execute() => this.SetVisibility(this.visibility == null ? !chart.VolumeAnalysisRenderersSet.LeftProfileVisible : this.visibility.Value);

        private void SetVisibility(bool visibility) =>
            chart.VolumeAnalysisRenderersSet.LeftProfileVisible = visibility;

        /// <summary>
        /// Undo and redo are refused once the chart is gone or marked GoingToDispose.
        /// </summary>
        public bool CanUndo() => chart is { GoingToDispose: false };
        /// <summary>
        /// Undo flips again in toggle mode and otherwise sets the opposite of the fixed value; for
        /// example, a fixed false gives true.
        /// </summary>
        public void Undo() => SetVisibility(this.visibility == null ? !chart.VolumeAnalysisRenderersSet.LeftProfileVisible : !this.visibility.Value);

        public bool CanRedo() => chart is { GoingToDispose: false };
        public void Redo() => this.Execute();

        public void Dispose() => chart = null;
    }
}
