/*
 * Checkable, undoable command that sets the time histogram visibility of a chart's volume analysis
 * renderers. It uses a value fixed at construction or, with null, flips the current state. It is
 * not offered on DOM surface or TPO charts, and every member reads the chart field that Dispose
 * clears.
 */
using System.Reflection;
using TradingPlatform.PresentationLayer.Commands.Base;
using TradingPlatform.PresentationLayer.Renderers.Chart.DomSurface;
using TradingPlatform.PresentationLayer.Renderers.Chart.TPO;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands.VolumeAnalysis
{
    [Obfuscation(Exclude = true)]
    public class SetTimeHistogramVisibilityChartCommand : IChartCommand, ICheckable, IUndoRedo
    {
        private TradingPlatform.PresentationLayer.Renderers.Chart.Chart chart;
        private readonly bool? visibility;

        public SetTimeHistogramVisibilityChartCommand(TradingPlatform.PresentationLayer.Renderers.Chart.Chart chart, bool? visibility = null)
        {
            this.chart = chart;
            this.visibility = visibility;
        }

        public bool IsActive => chart?.VolumeAnalysisRenderersSet?.TimeHistogramVisible ?? false;

        public bool Visible
        {
            get
            {
                return chart is not null and not DomSurfaceChart and not TPOChart;
            }
        }

        public bool Enabled => chart != null;

        public string VisualName => ChartStrings.TimeHistogramVisibility();

        public void Execute()
        {
            // Example: with null and the histogram hidden this is true; with a fixed false it is
            // false whatever the current state.
            bool visibility = this.visibility == null
                ? !chart.VolumeAnalysisRenderersSet.TimeHistogramVisible
                : this.visibility.Value;

            SetVisibility(visibility);
        }

        private void SetVisibility(bool visibility) =>
            chart.VolumeAnalysisRenderersSet.TimeHistogramVisible = visibility;

        public bool CanUndo() => chart is { GoingToDispose: false };
        /// <summary>
        /// In fixed mode Undo writes the opposite of the fixed value, so it does not restore a
        /// state that already matched that value.
        /// </summary>
        public void Undo() => SetVisibility(this.visibility == null ? !chart.VolumeAnalysisRenderersSet.TimeHistogramVisible : !this.visibility.Value);

        public bool CanRedo() => chart is { GoingToDispose: false };
        public void Redo() => this.Execute();

        public void Dispose() => chart = null;
    }
}
