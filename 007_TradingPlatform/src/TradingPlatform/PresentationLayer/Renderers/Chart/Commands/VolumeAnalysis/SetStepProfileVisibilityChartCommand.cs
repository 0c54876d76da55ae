/*
 * Checkable, undoable, cloneable command that sets the visibility of one of five step profiles on
 * a chart, chosen by an index from 1 to 5. It toggles when the stored visibility is null and sets
 * a fixed value otherwise. The write-only Visibility property lets a caller fix that value after
 * construction, and Clone copies chart, index and mode into a new command.
 */
using System;
using System.Reflection;
using TradingPlatform.PresentationLayer.Commands.Base;
using TradingPlatform.PresentationLayer.Renderers.Chart.DomSurface;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands.VolumeAnalysis
{
    [Obfuscation(Exclude = true)]
    public class SetStepProfileVisibilityChartCommand : IChartCommand, ICheckable, IUndoRedo, ICloneable
    {
        private TradingPlatform.PresentationLayer.Renderers.Chart.Chart chart;
        /// <summary>
        /// Not readonly, so the Visibility setter can change the mode; once set, it cannot go back
        /// to null.
        /// </summary>
        private bool? visibility;
        private readonly int index;
        public int Index => index;

        public bool Visibility
        {
            set => visibility = value;
        }

        public bool IsActive => chart != null && IsVisible();

        public SetStepProfileVisibilityChartCommand(TradingPlatform.PresentationLayer.Renderers.Chart.Chart chart, int index, bool? visibility = null)
        {
            this.chart = chart;
            this.index = index;
            this.visibility = visibility;
        }

        /// <summary>
        /// The copy shares the chart reference, so both commands act on the same chart.
        /// </summary>
        private SetStepProfileVisibilityChartCommand(SetStepProfileVisibilityChartCommand source)
        {
            this.chart = source.chart;
            this.index = source.Index;
            this.visibility = source.visibility;
        }

        public bool Visible => chart is not null and not DomSurfaceChart;
        public bool Enabled => chart != null;

        /// <summary>
        /// Example: index 3 gives the localized prefix followed by 3.
        /// </summary>
        public string VisualName => $"{ChartStrings.StepProfileVisibilityPrefix()}{Index}";

        public void Execute() => this.SetVisibility(this.visibility == null ? !IsVisible() : this.visibility.Value);

        public bool CanUndo() => chart is { GoingToDispose: false };
        public void Undo() => this.SetVisibility(this.visibility == null ? !IsVisible() : !this.visibility.Value);

        public bool CanRedo() => chart is { GoingToDispose: false };
        public void Redo() => this.Execute();

        /// <summary>
        /// Maps index 1 to StepProfileVisible and 2 to 5 to the numbered properties; any other
        /// index reads as hidden.
        /// </summary>
        private bool IsVisible()
        {
            return Index switch
            {
                1 => chart.VolumeAnalysisRenderersSet.StepProfileVisible,
                2 => chart.VolumeAnalysisRenderersSet.StepProfileVisible2,
                3 => chart.VolumeAnalysisRenderersSet.StepProfileVisible3,
                4 => chart.VolumeAnalysisRenderersSet.StepProfileVisible4,
                5 => chart.VolumeAnalysisRenderersSet.StepProfileVisible5,
                _ => false
            };
        }

        /// <summary>
        /// Indexes outside 1 to 5 match no case, so Execute, Undo and Redo do nothing for them.
        /// </summary>
        private void SetVisibility(bool visibility)
        {
            switch (Index)
            {
                case 1:
                    chart.VolumeAnalysisRenderersSet.StepProfileVisible = visibility;
                    break;
                case 2:
                    chart.VolumeAnalysisRenderersSet.StepProfileVisible2 = visibility;
                    break;
                case 3:
                    chart.VolumeAnalysisRenderersSet.StepProfileVisible3 = visibility;
                    break;
                case 4:
                    chart.VolumeAnalysisRenderersSet.StepProfileVisible4 = visibility;
                    break;
                case 5:
                    chart.VolumeAnalysisRenderersSet.StepProfileVisible5 = visibility;
                    break;
            }
        }

        public void Dispose() => chart = null;

        public object Clone() => new SetStepProfileVisibilityChartCommand(this);
    }
}
