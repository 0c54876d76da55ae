using StatMatrixPanel.Core.Algorithm;
using System.Collections.Generic;
using System.Runtime.InteropServices.Marshalling;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;

namespace CorrelationMatrixPanel
{
    /// <summary>
    /// One symbol column of the matrix with its cells; Id and Name read from Symbol, so they throw
    /// until a symbol is assigned.
    /// </summary>
    class Column: IVisualPriority, ICurrentSymbol
    {
        /// Calculation params for this symbol/column
        public List<Cell> Cells { get; private set; }

        public Column(Symbol symbol)
        {
            this.Symbol = symbol;
            this.Cells = new List<Cell>();
        }
        /// <summary>
        /// Symbol definition
        /// </summary>
        public Symbol Symbol { get; private set; }

        /// <summary>
        /// Symbol connection identifier.
        /// </summary>
        public string Id => Symbol.Id;

        /// <summary>
        /// Ordering index of this symbol for column sort order. This 
        /// index is used by the sort algorithm to set the final 
        /// display order of this column.
        /// </summary>
        public int SortIndex { get; set; }
        
        /// symbol name ot display
        public string Name => Symbol.Name;

        int IVisualPriority.RowIndex { get; set; }
        bool IVisualPriority.Visible { get; set; }

        /// <summary>
        /// Assigning the current symbol replaces the column's Symbol, which also changes Id and
        /// Name.
        /// </summary>
        Symbol ICurrentSymbol.CurrentSymbol
        {
            get => Symbol;
            set => Symbol = value;
        }
    }
}
