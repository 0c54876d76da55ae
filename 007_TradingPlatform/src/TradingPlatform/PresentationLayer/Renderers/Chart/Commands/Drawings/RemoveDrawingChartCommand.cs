/*
 * Removes one drawing from a drawings collection as an undoable command. The constructor saves the
 * drawing's Id, type and settings, because Undo must rebuild a new drawing from them and give it
 * back the old Id. Redo finds the drawing by that Id and removes it again. Undo and redo are
 * allowed only while the collection reports itself alive through ILifeless.
 */
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands.Drawings
{
    public class RemoveDrawingChartCommand : IChartCommand, IUndoRedo
    {
        private IChartDrawingsCollection drawingsCollection;
        private IDrawing drawing;
        private readonly string drawingId;
        private readonly DrawingType type;
        private readonly IList<SettingItem> settings;

        public RemoveDrawingChartCommand(IChartDrawingsCollection drawingsCollection, IDrawing drawing)
        {
            this.drawingsCollection = drawingsCollection;
            this.drawing = drawing;

            // With a null drawing nothing is saved, so Undo and Redo do nothing.
            if (this.drawing == null)
                return;

            drawingId = this.drawing.Id;
            type = this.drawing.Type;
            settings = this.drawing.Settings;
        }

        public bool Visible => drawingsCollection != null && drawing != null;

        public bool Enabled => drawingsCollection != null && drawing != null;

        public string VisualName => null;

        public void Execute()
        {
            drawingsCollection.Remove(drawing);
        }

        public bool CanUndo()
        {
            return drawingsCollection is ILifeless lifeless && lifeless.IsAlive;
        }

        public void Undo()
        {
            if (settings == null)
                return;

            drawing = DataCacheTool.Create(type);
            drawing.Settings = settings;

            drawingsCollection.Add(drawing);

            if (!string.IsNullOrEmpty(drawingId) && drawing is DataCacheTool tool)
            {
                // Restoring the Id lets a later Redo find this rebuilt drawing by the saved Id.
                tool.Id = drawingId;
            }
        }

        public bool CanRedo()
        {
            return drawingsCollection is ILifeless lifeless && lifeless.IsAlive;
        }

        public void Redo()
        {
            if (string.IsNullOrEmpty(drawingId))
                return;

            // The reference is refreshed because Undo replaced it with a rebuilt instance.
            drawing = drawingsCollection.FindById(drawingId);
            Execute();
        }

        public void Dispose()
        {
            drawingsCollection = null;
            drawing = null;
        }
    }
}
