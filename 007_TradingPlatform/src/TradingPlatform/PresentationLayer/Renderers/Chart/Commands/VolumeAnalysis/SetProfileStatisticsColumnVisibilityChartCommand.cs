/*
 * Checkable, undoable command that flips one TPO statistics column, chosen by item type, between
 * visible and hidden on a TPO chart statistic renderer. Execute, Undo and Redo all flip the same
 * column, so each call reverses the one before it.
 */
using System.Reflection;
using TradingPlatform.PresentationLayer.Commands.Base;
using TradingPlatform.PresentationLayer.Renderers.Chart.TPO;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands.VolumeAnalysis
{
    [Obfuscation(Exclude = true)]
    public class SetProfileStatisticsColumnVisibilityChartCommand : IChartCommand, ICheckable, IUndoRedo
    {
        private TradingPlatform.PresentationLayer.Renderers.Chart.TPO.TPOChartStatisticRenderer renderer;
        private readonly TPOChartStatisticRendererItemType itemType;

        public SetProfileStatisticsColumnVisibilityChartCommand(TradingPlatform.PresentationLayer.Renderers.Chart.TPO.TPOChartStatisticRenderer renderer, TPOChartStatisticRendererItemType field)
        {
            this.renderer = renderer;
            this.itemType = field;
        }

        /// <summary>
        /// The one-argument Visibility overload reads the state and the two-argument overload
        /// writes it.
        /// </summary>
        public bool IsActive => renderer?.Visibility(itemType) ?? false;

        public bool Visible => renderer != null;

        public bool Enabled => renderer != null;

        public string VisualName => renderer?.ColumnsSettings[itemType].Text;

        public void Execute() => renderer.Visibility(itemType, !renderer.Visibility(itemType));

        /// <summary>
        /// Refused once disposed or when the renderer reports it is no longer alive.
        /// </summary>
        public bool CanUndo() => renderer?.IsAlive ?? false;
        public void Undo() => this.Execute();

        public bool CanRedo() => renderer?.IsAlive ?? false;
        public void Redo() => this.Execute();

        public void Dispose() => renderer = null;
    }
}
