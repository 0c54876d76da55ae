/*
 * Pastes drawings from the shared Chart.Clipboard onto a chart as new drawings bound to the
 * chart's symbol, and keeps the created drawings for undo. Undo removes them by Id. Redo recreates
 * them from type and settings and replaces the kept list, so the next Undo finds the new Ids.
 * Before a paste, IsConfirmationRequired asks for confirmation when a drawing would lie wholly
 * outside the visible vertical range.
 */
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.BusinessLayer.Utils;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands.Drawings
{
    public class PasteDrawingsChartCommand : IChartCommand, IUndoRedo, IConfirmable
    {
        private Chart chart;
        private IList<IDrawing> drawings;

        public PasteDrawingsChartCommand(Chart chart)
        {
            this.chart = chart;
            drawings = new List<IDrawing>();
        }

        public bool Visible => chart != null;

        public bool Enabled => Chart.Clipboard != null && Chart.Clipboard.Drawings.Any();

        public string VisualName => Loc.Paste;

        public void Execute()
        {
            foreach (var oldDrawing in Chart.Clipboard.Drawings)
            {
                // New instances are built from type and settings, so the clipboard copies are
                // never added themselves and can be pasted again.
                var newDrawing = DataCacheTool.Create(oldDrawing.Type);
                newDrawing.Settings = oldDrawing.Settings;
                newDrawing.Symbol = chart.Model.Symbol;
                newDrawing.State = DrawingState.Normal;
                chart.Drawings.Add(newDrawing);
                drawings.Add(newDrawing);
            }
        }

        public bool CanUndo()
        {
            return chart?.Drawings is ILifeless lifeless && lifeless.IsAlive && drawings.Any();
        }

        public void Undo()
        {
            foreach (var drawing in drawings)
            {
                var deleteDrawing = chart.Drawings.FindById(drawing.Id);
                // Stops at the first drawing that is no longer in the collection, leaving later
                // ones in place.
                if (deleteDrawing == null)
                    return;

                chart.Drawings.Remove(deleteDrawing);
            }
        }

        public bool CanRedo()
        {
            return chart?.Drawings is ILifeless lifeless && lifeless.IsAlive && drawings.Any();
        }

        public void Redo()
        {
            for (int i = 0; i < drawings.Count; i++)
            {
                var oldDrawing = drawings[i];
                var newDrawing = DataCacheTool.Create(oldDrawing.Type);
                newDrawing.Settings = oldDrawing.Settings;

                chart.Drawings.Add(newDrawing);

                // Replacing the entry lets the next Undo find the drawing by its new Id.
                drawings[i] = newDrawing;
            }
        }

        public bool IsConfirmationRequired
        {
            get
            {
                // No confirmation is needed when the clipboard has no symbol or no drawings.
                if (Chart.Clipboard == null || Chart.Clipboard.Symbol == null ||
                    !Chart.Clipboard.Drawings.Any())
                    return false;

                var chartWindow = chart?.MainWindow;
                // NaN bounds mean the main window has no valid scale yet, so no check is made.
                if (chartWindow == null || double.IsNaN(chartWindow.FminFloatY) || double.IsNaN(chartWindow.FmaxFloatY))
                    return false;

                var interval = new Interval<double>(chart.MainWindow.FminFloatY, chart.MainWindow.FmaxFloatY);

                // Point index 1 is tested against the vertical range. Example: with a range of 100
                // to 110, a drawing with points at 95 and 120 has none inside, so confirmation is
                // required; a single point at 105 avoids it.
                return Chart.Clipboard.Drawings.Any(a => a.Points.All(p => !interval.Contains(p[1])));
            }
        }

        public string ConfirmationText => loc._(Loc.DrawingDoesNotFitTheScale, null, Loc.PasteAnyway);

        public void Dispose()
        {
            chart = null;
            drawings = null;
        }
    }
}
