/*
 * Pairs a Symbol with its drawings, wrapping each IDrawing in a 너.너낱 at construction.
 */
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;

namespace ChartFix
{
    internal class SymbolDrawings
    {
        private readonly IList<너.너낱> drawings;

        private readonly Symbol symbol;

        public Symbol Symbol => symbol;

        public IList<너.너낱> Drawings => drawings;

        public SymbolDrawings(Symbol symbol, IEnumerable<IDrawing> drawings)
        {
            this.symbol = symbol;
            // ToList runs the lazy Select at once, so the wrappers are built a single time and
            // Drawings returns the same list on every read.
            this.drawings = drawings.Select((IDrawing drawing) => new 너.너낱(drawing)).ToList();
        }
    }
}
