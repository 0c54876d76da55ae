/*
 * Adds one drawing to a drawings collection as an undoable command. The constructor saves the
 * drawing's type and settings so that Redo can rebuild an equivalent drawing after Undo removed
 * the original. Execute records the Id the added drawing received, and Undo uses it to find the
 * drawing again. Undo and redo are allowed only while the collection reports itself alive through
 * ILifeless.
 */
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands.Drawings
{
    public class AddDrawingChartCommand : IChartCommand, IUndoRedo
    {
        private IChartDrawingsCollection drawingsCollection;
        private IDrawing drawing;
        private readonly DrawingType type;
        private readonly IList<SettingItem> settings;
        /// <summary>
        /// Set only when the drawing is a DataCacheTool; Undo looks the drawing up by this Id.
        /// </summary>
        private string drawingId;

        public AddDrawingChartCommand(IChartDrawingsCollection drawingsCollection, IDrawing drawing)
        {
            this.drawingsCollection = drawingsCollection;
            this.drawing = drawing;

            if (this.drawing != null)
            {
                type = this.drawing.Type;
                settings = this.drawing.Settings;
            }
        }

        public bool Visible => drawingsCollection != null && drawing != null;

        public bool Enabled => drawingsCollection != null && drawing != null;

        public string VisualName => $"{Loc.Insert}...";

        public void Execute()
        {
            drawingsCollection.Add(drawing);

            if (drawing is DataCacheTool tool)
            {
                drawingId = tool.Id;
            }
        }

        public bool CanUndo()
        {
            return drawingsCollection is ILifeless lifeless && lifeless.IsAlive;
        }

        public void Undo()
        {
            // Looks the drawing up by Id instead of reusing the stored reference, because after a
            // Redo the collection holds a rebuilt instance.
            drawing = drawingsCollection.FindById(drawingId);

            if (drawing == null)
                return;

            drawingsCollection.Remove(drawing);
        }

        public bool CanRedo()
        {
            return drawingsCollection is ILifeless lifeless && lifeless.IsAlive;
        }

        public void Redo()
        {
            // Settings are null only when the constructor got a null drawing, and then there is
            // nothing to rebuild.
            if (settings == null)
                return;

            drawing = DataCacheTool.Create(type);
            drawing.Settings = settings;

            // Execute overwrites drawingId with the rebuilt drawing's Id, so the first Id is kept
            // here and written back onto the tool. This keeps one Id across any number of
            // undo/redo cycles.
            var originalId = drawingId;

            Execute();

            if (originalId != null && drawing is DataCacheTool tool)
            {
                tool.Id = originalId;
                drawingId = originalId;
            }
        }

        public void Dispose()
        {
            drawingsCollection = null;
            drawing = null;
        }
    }
}
