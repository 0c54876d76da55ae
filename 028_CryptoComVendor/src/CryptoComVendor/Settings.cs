/*
 * Holds connection endpoint strings and per-symbol subscription bookkeeping.
 * SymbolSubscriptionState records which requirement kinds are requested for the main and snapshot
 * streams, and recomputes two derived flags after every add or remove. It also caches the last
 * ticker and the best bid and ask, so callers can tell whether a new update differs from the
 * previous one.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using CryptoComVendor.API.ApplicationSettings;
using CryptoComVendor.API.Models;
using TradingPlatform.BusinessLayer;


namespace CryptoComVendor
{
    /// <summary>
    /// Three strings, set only by the constructor.
    /// </summary>
    class Credentials
    {
        public string RestAPI { get; private set; }
        public string UserApiWebsoket { get; private set; }
        public string MarketDataWebsoket { get; private set; }

        public Credentials(string restAPI, string userApiWebsoket, string marketDataWebsoket)
        {
            RestAPI = restAPI;
            UserApiWebsoket = userApiWebsoket;
            MarketDataWebsoket = marketDataWebsoket;
        }
    }
    


    class SymbolSubscriptionState
    {
        /// <summary>
        /// These are HashSets, so adding the same requirement twice stores it once and a single
        /// remove clears it.
        /// </summary>
        private readonly HashSet<SubscriptionRequirement> MainSubscriptionRequests = [];
        private readonly HashSet<SubscriptionRequirement> SnapshotSubscriptionRequests = [];

        internal CryptoComInstrument Symbol
        {
            get; private set;
        }

        internal bool HasMainSubscription => MainSubscriptionRequests.Count > 0;

        internal bool IsTradesSnapshotReceived { get; set; } = false;

        internal CryptoComTickerInfo LastTicker { get; private set; }

        internal CryptoComOrderBookItem? BestBid { get; private set; }

        internal CryptoComOrderBookItem? BestAsk { get; private set; }

        internal bool HasFullOrderBookSubscription { get; private set; }

        internal bool HasQuoteSubscription { get; private set; }

        public SymbolSubscriptionState(CryptoComInstrument symbol)
        {
            Symbol = symbol;
        }

        internal void AddSnapshotSubscription(SubscriptionRequirement requirement)
        {
            SnapshotSubscriptionRequests.Add(requirement);
            UpdateSubscriptionFlags();
        }

        internal void AddMainSubscription(SubscriptionRequirement requirement)
        {
            MainSubscriptionRequests.Add(requirement);
            UpdateSubscriptionFlags();
        }

        internal void RemoveSnapshotSubscription(SubscriptionRequirement requirement)
        {
            SnapshotSubscriptionRequests.Remove(requirement);
            UpdateSubscriptionFlags();
        }

        internal void RemoveMainStreamSubscription(SubscriptionRequirement requirement)
        {
            MainSubscriptionRequests.Remove(requirement);
            UpdateSubscriptionFlags();
        }

        internal bool UpdateTicker(CryptoComTickerInfo ticker)
        {
            // Returns true for the first ticker, or when the 24h high, low, change or volume
            // differs. A change only in last, bid or ask returns false. The new ticker is stored
            // either way.
            bool tickerInfoIsChanged = LastTicker == null ||
                ticker.High24 != LastTicker.High24 ||
                ticker.Low24 != LastTicker.Low24 ||
                ticker.Change24 != LastTicker.Change24 ||
                ticker.Volume24 != LastTicker.Volume24;

            LastTicker = ticker;

            return tickerInfoIsChanged;
        }

        internal bool UpdateQuoteTicker(CryptoComOrderBookUpdate quoteUpdate)
        {
            // An update that lacks either side returns false and leaves the cached best levels
            // untouched.
            if (quoteUpdate.Asks.Length == 0 || quoteUpdate.Bids.Length == 0)
                return false;

            // Index 0 of each side is taken as the top of that side.
            CryptoComOrderBookItem bid = quoteUpdate.Bids[0];
            CryptoComOrderBookItem ask = quoteUpdate.Asks[0];

            // The first complete update always counts as a change. After that, any difference in
            // top price or top quantity does.
            bool orderBookIsUpdated = BestBid == null || BestAsk == null
                || (BestBid.Value.Price != bid.Price || BestBid.Value.Quantity != bid.Quantity ||
                    BestAsk.Value.Price != ask.Price || BestAsk.Value.Quantity != ask.Quantity);

            BestAsk = ask;
            BestBid = bid;

            return orderBookIsUpdated;
        }


        /// <summary>
        /// Each flag is set when its requirement appears in either set, so it stays on until the
        /// requirement is removed from both.
        /// </summary>
        private void UpdateSubscriptionFlags()
        {
            HasFullOrderBookSubscription = SnapshotSubscriptionRequests.Contains(SubscriptionRequirement.FullBook) ||
                                           MainSubscriptionRequests.Contains(SubscriptionRequirement.FullBook);

            HasQuoteSubscription = SnapshotSubscriptionRequests.Contains(SubscriptionRequirement.QuoteTicker) ||
                                   MainSubscriptionRequests.Contains(SubscriptionRequirement.QuoteTicker);

        }
    }
}
