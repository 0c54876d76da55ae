/*
 * Queues history request parameters paired with a callback; Process loads history through the
 * assigned loader and hands the list to that request's callback.
 */
using System;
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;

namespace LMAXVendor {
    class HistoryRequestItem
    {
        public HistoryRequestParameters Parameters;
        public Action<IList<IHistoryItem>> Callback;
    }
    
    class HistoryRequestProcessor : BufferedProcessorWithPriority<HistoryRequestItem>
    {
        public Func<HistoryRequestParameters, IList<IHistoryItem>> HistoryLoader;
        
        public HistoryRequestProcessor() : base(1)
        {
            ProcessTreadsCount = 1;
        }
        
        protected override void Process(HistoryRequestItem subject)
        {
            // With no loader assigned, result is null and the callback still receives null.
            IList<IHistoryItem> result = HistoryLoader?.Invoke(subject.Parameters);
            subject.Callback?.Invoke(result);
        }
    }  
}
