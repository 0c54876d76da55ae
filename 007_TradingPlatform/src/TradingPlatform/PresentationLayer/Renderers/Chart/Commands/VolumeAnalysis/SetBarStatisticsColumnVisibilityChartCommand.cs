/*
 * Checkable, undoable command that flips one bar statistics column between shown and hidden on a
 * bar statistic renderer. Execute, Undo and Redo all flip the column, so each call reverses the
 * one before it.
 */
using System.Reflection;
using TradingPlatform.PresentationLayer.Commands.Base;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands.VolumeAnalysis
{
    [Obfuscation(Exclude = true)]
    public class SetBarStatisticsColumnVisibilityChartCommand : IChartCommand, ICheckable, IUndoRedo
    {
        private ChartBarStatisticRenderer renderer;
        private readonly BarStatisticField statisticField;

        public SetBarStatisticsColumnVisibilityChartCommand(ChartBarStatisticRenderer renderer, BarStatisticField field)
        {
            this.renderer = renderer;
            this.statisticField = field;
        }

        public bool IsActive => renderer?.GetColumnVisible(statisticField) ?? false;

        public bool Visible => renderer != null;

        public bool Enabled => renderer != null;

        /// <summary>
        /// Null once disposed; otherwise reads the column's full text from the renderer's column
        /// settings.
        /// </summary>
        public string VisualName => renderer?.ColumnsSettings[statisticField].FullText;

        public void Execute() => renderer.SetColumnVisible(statisticField, !renderer.GetColumnVisible(statisticField));

        /// <summary>
        /// Undo and redo are allowed only while the renderer is still held and reports itself
        /// alive.
        /// </summary>
        public bool CanUndo() => renderer?.IsAlive ?? false;
        public void Undo() => this.Execute();

        public bool CanRedo() => renderer?.IsAlive ?? false;
        public void Redo() => this.Execute();

        public void Dispose() => renderer = null;
    }
}
