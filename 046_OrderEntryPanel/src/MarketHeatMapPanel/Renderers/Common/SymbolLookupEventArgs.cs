/*
 * Carries one resolved symbol from a lookup selection, together with the full requested list and
 * its index in it.
 */
namespace MarketHeatMapPanel.Renderers.Common
{
    using System.Collections.Generic;
    using TradingPlatform.BusinessLayer;

    class SymbolLookupEventArgs
    {
        public IList<Symbol> RequestedSymbols { get; internal set; }
        public Symbol LiveSymbol { get; internal set; }
        public int SymbolIndex { get; internal set; }
    }
}
