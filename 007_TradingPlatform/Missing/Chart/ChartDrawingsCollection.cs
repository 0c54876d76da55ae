using System;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>The drawings of a chart: kept in the order added, found by id, listed by symbol; every change is told.</summary>
    public class ChartDrawingsCollection : IChartDrawingsCollection
    {
        private readonly List<IDrawing> drawings = new List<IDrawing>();

        public event Action<DrawingEventArgs> Added;
        public event Action<DrawingEventArgs> Removed;
        public event Action<DrawingEventArgs> Moved;
        public event Action<DrawingSelectionEventArgs> SelectionChanged;

        public void Add(IDrawing drawing)
        {
            if (drawing == null)
                return;
            lock (this.drawings)
            {
                if (this.drawings.Contains(drawing))
                    return;
                this.drawings.Add(drawing);
            }
            this.Added?.Invoke(new DrawingEventArgs(drawing));
        }

        public void Remove(IDrawing drawing)
        {
            bool removed;
            lock (this.drawings)
                removed = drawing != null && this.drawings.Remove(drawing);
            if (removed)
                this.Removed?.Invoke(new DrawingEventArgs(drawing));
        }

        public IDrawing FindById(string drawingId)
        {
            lock (this.drawings)
                return this.drawings.FirstOrDefault(d => d.Id == drawingId);
        }

        /// <summary>The drawings of the symbol and those shown for every symbol (all drawings where it is null).</summary>
        public List<IDrawing> GetAll(Symbol symbol = null)
        {
            lock (this.drawings)
            {
                if (symbol == null)
                    return this.drawings.ToList();
                return this.drawings.Where(d => d.Symbol == null || IsForAllSymbols(d.Availability)
                    || (d.Symbol.Id == symbol.Id && d.Symbol.ConnectionId == symbol.ConnectionId)).ToList();
            }
        }

        /// <summary>Tells that the drawing's points were moved.</summary>
        public void OnMoved(IDrawing drawing) => this.Moved?.Invoke(new DrawingEventArgs(drawing));

        /// <summary>Tells that the drawing was hovered, selected or let go.</summary>
        public void OnSelectionChanged(IDrawing drawing, DrawingSelectionState state) => this.SelectionChanged?.Invoke(new DrawingSelectionEventArgs(drawing, state));

        private static bool IsForAllSymbols(DrawingAvailability availability)
            => availability is DrawingAvailability.Global or DrawingAvailability.ForAllSymbols or DrawingAvailability.All;
    }
}
