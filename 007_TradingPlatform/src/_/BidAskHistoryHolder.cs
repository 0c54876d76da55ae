/*
 * Keeps a bid/ask tick history beside the history and parameters passed to the base HistoryHolder;
 * size defaults to 100.
 */
#region Imports
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
#endregion

namespace 너
{
    class BidAskHistoryHolder(IList<IHistoryItem> bidAskHistory, IList<IHistoryItem> history, HistoryRequestParameters parameters, int size = 100) : HistoryHolder(history, parameters, size)
    {
        readonly IList<IHistoryItem> _bidAskHistory = bidAskHistory;

        public IList<IHistoryItem> BidAskHistory => _bidAskHistory;
    }
}
