/*
 * Replaces a drawing's whole settings list through an undoable command. Execute swaps in the new
 * list and remembers the old one. Undo and Redo do not reuse the stored reference: each finds the
 * drawing again in the collection by the Id captured at construction, so they still work after the
 * drawing object has been replaced. Redo reruns Execute on the found drawing.
 */
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.My;
using Chart_ChartDrawingsCollection = TradingPlatform.BusinessLayer.Chart.IChartDrawingsCollection;
using Chart_IDrawing = TradingPlatform.BusinessLayer.Chart.IDrawing;
namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands.Drawings
{
    public class SetDrawingSettingsChartCommand : IChartCommand, IUndoRedo
    {
        private Chart_ChartDrawingsCollection drawingsCollection;
        private Chart_IDrawing drawing;
        private readonly IList<SettingItem> settings;
        private readonly string drawingId;
        private IList<SettingItem> pastSettings;

        public SetDrawingSettingsChartCommand(Chart_ChartDrawingsCollection drawingsCollection, Chart_IDrawing drawing, IList<SettingItem> settings)
        {
            this.drawingsCollection = drawingsCollection;
            this.drawing = drawing;
            this.settings = settings;
            // A null drawing leaves drawingId null, and Undo and Redo then do nothing.
            drawingId = this.drawing?.Id;
        }

        public bool Visible => drawingsCollection != null && drawing != null && settings != null;
        public bool Enabled => drawingsCollection != null && drawing != null && settings != null;

        public string VisualName => ChartObjectResources.TitleSetToolSettings;

        public void Execute()
        {
            if (drawing == null)
                return;

            // pastSettings is overwritten on every Execute. Because Redo follows an Undo that
            // restored the old list, the value saved here stays the original one.
            pastSettings = drawing.Settings;
            drawing.Settings = settings;
        }

        public bool CanUndo()
        {
            // Only a live ILifeless collection permits undo. After Dispose the null collection
            // fails the type check.
            return drawingsCollection is ILifeless && ((ILifeless)drawingsCollection).IsAlive;
        }

        public void Undo()
        {
            if (pastSettings == null || string.IsNullOrEmpty(drawingId))
                return;

            // If no drawing with this Id remains, drawing becomes null. Undo stops here, and a
            // later Redo's Execute also does nothing.
            drawing = drawingsCollection.FindById(drawingId);

            if (drawing == null)
                return;

            drawing.Settings = pastSettings;
        }

        public bool CanRedo()
        {
            return drawingsCollection is ILifeless && ((ILifeless)drawingsCollection).IsAlive;
        }

        public void Redo()
        {
            if (string.IsNullOrEmpty(drawingId))
                return;

            // Execute does the swap only when this lookup found the drawing.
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
