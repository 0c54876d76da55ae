/*
 * Groups the subscribers of one base candle symbol by exchange code. Subscribe creates a
 * DxFeedSubscriber for an exchange on first use, and UnSubscribe drops it once it holds no
 * subscription. A separate set of subscription details spans all exchanges, so Contains reports
 * whether any exchange still holds a given detail. Subscribe and UnSubscribe for one detail must
 * use a symbol with the same exchange code, because that code is the key into the subscriber map.
 */
using System.Collections.Concurrent;
using com.dxfeed.api.candle;
using DxFeedVendor.API;
using DxFeedVendor.HistoryCollector;
using DxFeedVendor.Internal;
using TradingPlatform.BusinessLayer.Integration;
using a = DxFeedVendor.a;

namespace DxFeedVendor.Common
{
    internal class DxFeedSubscriptionManager : IDisposable
    {
        #region Private fields
        
        private readonly ConcurrentDictionary<char, DxFeedSubscriber> _subscribers;// per exchange code.
        /// <summary>
        /// Union of the details held by every exchange's subscriber; a detail leaves this set only
        /// when no subscriber still contains it.
        /// </summary>
        private readonly HashSet<SubscriptionDetail> _subscribtionParameters;
        #endregion
        #region Public properties
        
        public CandleSymbol BaseSymbol { get; }
        
        public bool HasSubscribers => _subscribers.Count > 0;

        public IReadOnlyDictionary<char, DxFeedSubscriber> Subscribers => _subscribers;
        #endregion

        #region Constructor
        public DxFeedSubscriptionManager(CandleSymbol candleSymbol)
        {
            BaseSymbol = candleSymbol;
            _subscribers = new ConcurrentDictionary<char, DxFeedSubscriber>();
            _subscribtionParameters = new HashSet<SubscriptionDetail>();
        }
        #endregion

        #region Methods

        #region Subscribe
        internal DxFeedSubscriber Subscribe(CandleSymbol candleSymbol, SubscriptionDetail subscriptionDetail)
        {
            // get or create subscriber list concrete exchange
            if (!_subscribers.TryGetValue(candleSymbol.ExchangeCode, out var subscribers))
            {
                // The subscriber for an exchange is built from the first candle symbol seen with
                // that exchange code; later symbols with the same code reuse it.
                _subscribers[candleSymbol.ExchangeCode] = subscribers = new DxFeedSubscriber(candleSymbol);
            }
            subscribers.Subscribe(subscriptionDetail);
            _subscribtionParameters.Add(subscriptionDetail);
            return subscribers;
        }
        #endregion

        #region UnSubscribe
        internal DxFeedSubscriber UnSubscribe(CandleSymbol candleSymbol, SubscriptionDetail subscriptionDetail)
        {
            // Returns null when the exchange is unknown or its subscriber lacks this detail, and
            // leaves both collections unchanged.
            if (!_subscribers.TryGetValue(candleSymbol.ExchangeCode, out var subscribers) ||
                !subscribers.Contains(subscriptionDetail))
                return default;
            // Unsubscribe
            subscribers.UnSubscribe(subscriptionDetail);

            // Runs after the unsubscribe, so this exchange's subscriber is checked too. For
            // example, a detail held on exchanges 'A' and 'B' stays in the set after removal from
            // 'A' alone.
            if (_subscribers.Values.All(subscriber => !subscriber.Contains(subscriptionDetail)))
                _subscribtionParameters.Remove(subscriptionDetail);

            if (subscribers.HasSubscription)
                return subscribers;
            // The emptied subscriber is still returned after its exchange entry is removed, so the
            // caller can tell that the last subscription for that exchange went away.
            _subscribers.TryRemove(candleSymbol.ExchangeCode, out _);
            return subscribers;
        }

        #endregion
        internal bool Contains(SubscriptionDetail subscriptionDetail)
            => _subscribtionParameters.Contains(subscriptionDetail);

        /// <summary>
        /// Looks up the subscriber for one exchange code without creating it; returns false and
        /// null when none exists.
        /// </summary>
        internal bool Subscribtion(char exchangeCode, out DxFeedSubscriber subscribers) 
            => _subscribers.TryGetValue(exchangeCode, out subscribers);
        public void Dispose()
        {
            // Only empties both collections; the subscribers themselves get no UnSubscribe call.
            _subscribers.Clear();
            _subscribtionParameters.Clear();
        }
        #endregion
    }
}
