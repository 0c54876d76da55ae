/*
 * Toggles the volume bars on a chart. The toggle is its own inverse, so Undo and Redo just run
 * Execute again, and both are allowed only while the chart is set and not about to be disposed.
 * The command is hidden on DOM surface and TPO charts and when the instrument is missing or has no
 * volume type.
 */
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Renderers.Chart.DomSurface;
using TradingPlatform.PresentationLayer.Renderers.Chart.TPO;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands.General.View
{
    public class ShowVolumeChartCommand : IChartCommand, IUndoRedo, ICheckable
    {
        private Chart chart;

        public ShowVolumeChartCommand(Chart chart)
        {
            this.chart = chart;
        }

        public bool IsActive => chart?.volumeBarsRenderer?.Visible ?? false;

        /// <summary>
        /// Both type checks are false for a null chart, so in that case the instrument null check
        /// is what hides the command.
        /// </summary>
        public bool Visible => !(chart is DomSurfaceChart || chart is TPOChart) &&
                                   chart?.Instrument != null &&
                                   chart?.Instrument.VolumeType != SymbolVolumeType.None;

        public bool Enabled => chart != null;

        public string VisualName => $"{Loc.Volume}...";

        public void Execute()
        {
            chart.volumeBarsRenderer.Visible = !chart.volumeBarsRenderer.Visible;
        }

        public bool CanUndo()
        {
            return chart != null && !chart.GoingToDispose;
        }

        public void Undo()
        {
            Execute();
        }

        public bool CanRedo()
        {
            return chart != null && !chart.GoingToDispose;
        }

        public void Redo()
        {
            Execute();
        }

        public void Dispose()
        {
            chart = null;
        }
    }
}
