/*
 * Keeps a per-symbol record of which data kinds are subscribed, and raises GetNewRequests only for
 * requests that pass its checks. Turning quote or last on or off while the other stays on is
 * absorbed without an event. Level2 requests are always passed on.
 */
namespace CoinbaseProVendor.Base
{
    using System;
    using System.Collections.Generic;
    using TradingPlatform.BusinessLayer.Utils;

    internal class CoinbaseSubscriptionProcessor : BufferedProcessor<CoinbaseSubscribeMessage>
    {
        #region Events
        private event Action<CoinbaseSubscribeMessage> NewRequest;
        public event Action<CoinbaseSubscribeMessage> GetNewRequests
        {
            add { NewRequest += value; }
            remove { NewRequest -= value; }
        }
        #endregion

        #region Properties
        public Dictionary<string, CoinbaseTickerSubscribe> SubscriberCache { get; private set; }
        #endregion
        #region Constructors
        public CoinbaseSubscriptionProcessor()
        {
            SubscriberCache = new Dictionary<string, CoinbaseTickerSubscribe>();
        }
        #endregion
        #region Methods
        protected override void Process(CoinbaseSubscribeMessage request)
        {
            // Only a subscribe creates an entry, so an unsubscribe for a symbol not in the cache
            // throws KeyNotFoundException at the indexer below.
            if (request.RequestType == CoinbaseRequestType.subscribed && !SubscriberCache.ContainsKey(request.SymbolId))
            {
                SubscriberCache[request.SymbolId] = new CoinbaseTickerSubscribe(request.SymbolId);
            }

            // Trace for BTC-USD: subscribe last creates the entry and raises; subscribe quote
            // returns silently; unsubscribe last returns silently; unsubscribe quote clears both
            // flags, removes the entry and raises.
            if (request.QuoteType == CoinbaseQuoteType.quote)
            {
                SubscriberCache[request.SymbolId].ReceiveQuote = request.RequestType == CoinbaseRequestType.subscribed;
                if (SubscriberCache[request.SymbolId].ReceiveLast)
                {
                    return;
                }
            }
            else if (request.QuoteType == CoinbaseQuoteType.last)
            {
                SubscriberCache[request.SymbolId].ReceiveLast = request.RequestType == CoinbaseRequestType.subscribed;
                if (SubscriberCache[request.SymbolId].ReceiveQuote)
                {
                    return;
                }
            }
            else if (request.QuoteType == CoinbaseQuoteType.level2)
            {
                SubscriberCache[request.SymbolId].ReceiveLevel2 = request.RequestType == CoinbaseRequestType.subscribed;
            }

            // The entry is dropped once no kind remains, so a later subscribe starts from a new
            // record with DayBar null and IsFirstTrade false.
            if (!SubscriberCache[request.SymbolId].ReceiveLast && !SubscriberCache[request.SymbolId].ReceiveQuote && !SubscriberCache[request.SymbolId].ReceiveLevel2)
            {
                SubscriberCache.Remove(request.SymbolId);
            }


            NewRequest?.Invoke(request);
        }
        #endregion
    }
}
