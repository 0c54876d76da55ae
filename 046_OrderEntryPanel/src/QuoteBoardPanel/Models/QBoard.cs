/*
 * Holds one board's id, its display settings, the price values shown for it and the last history
 * stored through StoreHistoricalData.
 */
using System;
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;

namespace QuoteBoardPanel.Models
{
    internal sealed class QBoard
    {
        public QBoardState State { get; set; }
        public Guid Id { get; set; }
        public HistoricalData HistoricalData { get; set; }
        public List<SymbolPrice> Values { get; set; }

        internal void StoreHistoricalData(HistoricalData hd)
        {
            HistoricalData = hd;
        }
    }
}
