/*
 * Keeps the subscription state for one market. It records which subscription types are active,
 * split into a main set and an inner set, which channel names they use, and the last quote and
 * market info seen. UpdateQuote and UpdateMarketInfo merge incoming market info into those caches
 * and return whether any tracked value changed, so a caller can skip pushing unchanged data.
 * Dispose clears every set and both caches.
 */
namespace QuaroTro.Connection { using TradingPlatform.BusinessLayer; using System; using global::QuaroTro.API; using System.Collections.Generic; using System.Linq;
    internal class QuavaBexSymbolSubscription : IDisposable {
        /// <summary>
        /// Types are kept in two sets so HasMainSubscriptions and HasInnerSubscriptions can be
        /// asked separately, while channels is one set shared by both.
        /// </summary>
        private readonly HashSet<QuavaBexSubscriptionType> innerSubscriptions; private readonly HashSet<QuavaBexSubscriptionType> mainSubscriptions; private readonly HashSet<string> channels; private readonly QuavaBexMarket symbol; private QuavaBexQuote? lastQuote; private QuavaBexMarketInfo? lastMarketInfo;
        internal QuavaBexMarket Symbol => symbol; internal bool HasMainSubscriptions => mainSubscriptions.Count > 0; internal bool HasInnerSubscriptions => innerSubscriptions.Count > 0; internal bool HasSubscriptions => HasMainSubscriptions || HasInnerSubscriptions;
        internal QuavaBexQuote? LastQuote { get => lastQuote; private set => lastQuote = value; } internal QuavaBexMarketInfo? LastMarketInfo { get => lastMarketInfo; private set => lastMarketInfo = value; }
        public QuavaBexSymbolSubscription(QuavaBexMarket market) { symbol = market; innerSubscriptions = new HashSet<QuavaBexSubscriptionType>(); mainSubscriptions = new HashSet<QuavaBexSubscriptionType>(); channels = new HashSet<string>(); }
        internal void AddSubscription(QuavaBexSubscriptionType type, string channel, bool inner = false) { if (inner) innerSubscriptions.Add(type); else mainSubscriptions.Add(type); channels.Add(channel); }
        /// <summary>
        /// A channel is a plain set entry, so removing one type drops its channel even when another
        /// type added the same channel name.
        /// </summary>
        internal void RemoveSubscription(QuavaBexSubscriptionType type, string channel, bool inner = false) { if (inner) innerSubscriptions.Remove(type); else mainSubscriptions.Remove(type); channels.Remove(channel); }
        /// <summary>
        /// A type counts as subscribed if it is in either set.
        /// </summary>
        internal bool HasSubscription(QuavaBexSubscriptionType type) => mainSubscriptions.Contains(type) || innerSubscriptions.Contains(type);
        internal bool HasChannel(string channel) => channels.Contains(channel);
        /// <summary>
        /// The cached quote is created on first use. Only a present BestAsk or BestBid that differs
        /// from the cache counts as a change, and UpdateTime is copied without setting changed. For
        /// example, with a cached ask of 10 and bid of 8.5, info with ask 10 and bid 9 updates only
        /// the bid and returns true.
        /// </summary>
        internal bool UpdateQuote(QuavaBexMarketInfo info) {
            bool changed = false;
            if (LastQuote == null) LastQuote = new QuavaBexQuote();
            if (info.BestAsk.HasValue && info.BestAsk != LastQuote.AskPrice) { LastQuote.AskPrice = info.BestAsk.Value; changed = true; }
            if (info.BestBid.HasValue && info.BestBid != LastQuote.BidPrice) { LastQuote.BidPrice = info.BestBid.Value; changed = true; }
            if (info.UpdateTime.HasValue) LastQuote.Time = info.UpdateTime.Value;
            return changed;
        }
        internal bool UpdateMarketInfo(QuavaBexMarketInfo info) {
            bool changed = false;
            // BestBid and BestAsk are copied only when this cache is first created, and later
            // calls leave them unchanged here.
            if (LastMarketInfo == null) {
                LastMarketInfo = new QuavaBexMarketInfo();
                if (info.BestBid.HasValue && info.BestBid != LastMarketInfo.BestBid) { LastMarketInfo.BestBid = info.BestBid; changed = true; }
                if (info.BestAsk.HasValue && info.BestAsk != LastMarketInfo.BestAsk) { LastMarketInfo.BestAsk = info.BestAsk; changed = true; }
            }
            // Each remaining field is copied when present and different, and the copy flags a
            // change. A missing value never clears a cached one.
            if (info.MarketPrice.HasValue && info.MarketPrice != LastMarketInfo.MarketPrice) { LastMarketInfo.MarketPrice = info.MarketPrice; changed = true; }
            if (info.IndexPrice.HasValue && info.IndexPrice != LastMarketInfo.IndexPrice) { LastMarketInfo.IndexPrice = info.IndexPrice; changed = true; }
            if (info.LastTradePrice.HasValue && info.LastTradePrice != LastMarketInfo.LastTradePrice) { LastMarketInfo.LastTradePrice = info.LastTradePrice; changed = true; }
            if (info.OpenInterest.HasValue && info.OpenInterest != LastMarketInfo.OpenInterest) { LastMarketInfo.OpenInterest = info.OpenInterest; changed = true; }
            if (info.High24.HasValue && info.High24 != LastMarketInfo.High24) { LastMarketInfo.High24 = info.High24; changed = true; }
            if (info.Low24.HasValue && info.Low24 != LastMarketInfo.Low24) { LastMarketInfo.Low24 = info.Low24; changed = true; }
            if (info.AverageDailyVolume.HasValue && info.AverageDailyVolume != LastMarketInfo.AverageDailyVolume) { LastMarketInfo.AverageDailyVolume = info.AverageDailyVolume; changed = true; }
            // LastUpdateTime is copied without counting as a change, so an update that carries
            // only a new timestamp returns false.
            if (info.LastUpdateTime.HasValue && info.LastUpdateTime != LastMarketInfo.LastUpdateTime) LastMarketInfo.LastUpdateTime = info.LastUpdateTime;
            // Change24Premium is copied together with Change24Basis, and only when the basis
            // changes. A new premium with an unchanged basis is not stored.
            if (info.Change24Basis.HasValue && info.Change24Basis != LastMarketInfo.Change24Basis) { LastMarketInfo.Change24Basis = info.Change24Basis; LastMarketInfo.Change24Premium = info.Change24Premium; changed = true; }
            if (info.FundingRateBasis.HasValue && info.FundingRateBasis != LastMarketInfo.FundingRateBasis) { LastMarketInfo.FundingRateBasis = info.FundingRateBasis; changed = true; }
            return changed;
        }
        /// <summary>
        /// Clears all three sets and drops both caches, so the next update call builds new caches.
        /// </summary>
        public void Dispose() { mainSubscriptions.Clear(); innerSubscriptions.Clear(); channels.Clear(); LastMarketInfo = null; LastQuote = null; }
    }
}
