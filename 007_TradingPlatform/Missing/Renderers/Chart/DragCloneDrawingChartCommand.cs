// Chart centre: the command the tools renderer runs when a drawing is dragged with Shift held, which no
// file defines: a copy of the drawing is added where it stands (the drag then moves the original), undoably as any
// added drawing.
using System.Drawing;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.Drawings;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    internal sealed class DragCloneDrawingChartCommand : IChartCommand, IUndoRedo
    {
        private AddDrawingChartCommand add;

        public DragCloneDrawingChartCommand(IChartDrawingsCollection drawingsCollection, ChartToolRenderer renderer, ToolView tool, Point location)
        {
            if (drawingsCollection != null && tool?.dataCacheTool?.Clone() is DataCacheTool clone)
                this.add = new AddDrawingChartCommand(drawingsCollection, clone);
        }

        public bool Visible => this.add?.Visible == true;

        public bool Enabled => this.add?.Enabled == true;

        public string VisualName => this.add?.VisualName ?? string.Empty;

        public void Execute() => this.add?.Execute();

        public bool CanUndo() => this.add?.CanUndo() == true;

        public void Undo() => this.add?.Undo();

        public bool CanRedo() => this.add?.CanRedo() == true;

        public void Redo() => this.add?.Redo();

        public void Dispose()
        {
            this.add?.Dispose();
            this.add = null;
        }
    }
}
