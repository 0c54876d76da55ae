/*
 * Keeps per-symbol streaming state: which topics are subscribed, split into main and inner sets,
 * and the latest ticker, quote and spot price received. The Update methods merge each incoming
 * message into the stored snapshot and return true only when a tracked field changed, so a caller
 * can tell whether anything new arrived. The first message of each kind is stored as passed; later
 * ones modify that stored object in place and do not replace it. Nothing here takes a lock, and
 * HashSet is not safe for concurrent writes.
 */
using System;
using System.Collections.Generic;
using StreamConnectionManager.Models;
using TradingPlatform.BusinessLayer;

namespace 냶
{
    internal class DeltaSymbol
    {
        #region Fields

        /// <summary>
        /// Topics are the set keys, so adding the same topic twice has no effect and a single
        /// remove clears it; one topic can sit in both sets at once.
        /// </summary>
        private readonly HashSet<string> mainSubscriptions;
        private readonly HashSet<string> innerSubscriptions;

        private readonly IDeltaSymbol symbol;

        #endregion Fields

        #region Properties

        public IDeltaSymbol Symbol
        {
            get
            {
                return symbol;
            }
        }

        public bool HasMainSubscription
        {
            get
            {
                return mainSubscriptions.Count > 0;
            }
        }

        public bool HasInnerSubscription
        {
            get
            {
                return innerSubscriptions.Count > 0;
            }
        }

        private DeltaVendor.Common.Ticker lastTicker;

        public DeltaVendor.Common.Ticker LastTicker
        {
            get
            {
                return lastTicker;
            }
            private set
            {
                lastTicker = value;
            }
        }

        private DeltaVendor.Common.QuoteUpdate lastQuote;

        public DeltaVendor.Common.QuoteUpdate LastQuote
        {
            get
            {
                return lastQuote;
            }
            private set
            {
                lastQuote = value;
            }
        }

        private DeltaVendor.Common.PriceValue lastSpotPrice;

        public DeltaVendor.Common.PriceValue LastSpotPrice
        {
            get
            {
                return lastSpotPrice;
            }
            private set
            {
                lastSpotPrice = value;
            }
        }

        #endregion Properties

        #region Constructors

        /// <summary>
        /// Both sets start empty and the three cached values start null, so the first Update call
        /// of each kind always returns true.
        /// </summary>
        public DeltaSymbol(IDeltaSymbol vendorSymbol)
        {
            symbol = vendorSymbol;
            mainSubscriptions = new HashSet<string>();
            innerSubscriptions = new HashSet<string>();
        }

        #endregion Constructors

        #region Methods

        /// <summary>
        /// isInner picks the set, and HasMainSubscription and HasInnerSubscription then report the
        /// two sets independently.
        /// </summary>
        internal void AddSubscription(StreamMetadata metadata, bool isInner)
        {
            if (isInner)
                innerSubscriptions.Add(metadata.Topic);
            else
                mainSubscriptions.Add(metadata.Topic);
        }

        /// <summary>
        /// Removes only from the chosen set, so a topic that was also added with the other flag
        /// still counts for IsSubscribed.
        /// </summary>
        internal void RemoveSubscription(StreamMetadata metadata, bool isInner)
        {
            if (isInner)
                innerSubscriptions.Remove(metadata.Topic);
            else
                mainSubscriptions.Remove(metadata.Topic);
        }

        internal bool IsSubscribed(string topic)
        {
            return mainSubscriptions.Contains(topic) || innerSubscriptions.Contains(topic);
        }

        /// <summary>
        /// Leaves LastTicker, LastQuote and LastSpotPrice in place, so after a resubscription
        /// updates are compared against the old snapshot.
        /// </summary>
        internal void ClearSubscriptions()
        {
            mainSubscriptions.Clear();
            innerSubscriptions.Clear();
        }

        /// <summary>
        /// Returns true on the first ticker, and afterwards only when Open, High, Low, Volume,
        /// Turnover, MarkBasis, OpenInterest or FundingRate changed. A null incoming field leaves
        /// the stored value untouched. For example, with stored Open 100, an incoming Open of null
        /// keeps 100 and reports nothing, while 101 stores 101 and returns true. A null ticker is
        /// stored on the first call but throws on any later one.
        /// </summary>
        internal bool UpdateTicker(DeltaVendor.Common.Ticker ticker)
        {
            bool isDataUpdated = false;

            if (LastTicker == null)
            {
                LastTicker = ticker;
                isDataUpdated = true;
            }
            else
            {
                if (ticker.Open != null && ticker.Open != LastTicker.Open)
                {
                    LastTicker.Open = ticker.Open;
                    isDataUpdated = true;
                }
                if (ticker.High != null && ticker.High != LastTicker.High)
                {
                    LastTicker.High = ticker.High;
                    isDataUpdated = true;
                }
                if (ticker.Low != null && ticker.Low != LastTicker.Low)
                {
                    LastTicker.Low = ticker.Low;
                    isDataUpdated = true;
                }
                if (ticker.Volume != null && ticker.Volume != LastTicker.Volume)
                {
                    LastTicker.Volume = ticker.Volume;
                    isDataUpdated = true;
                }
                if (ticker.Turnover != null && ticker.Turnover != LastTicker.Turnover)
                {
                    LastTicker.Turnover = ticker.Turnover;
                    isDataUpdated = true;
                }
                if (ticker.MarkBasis != null && ticker.MarkBasis != LastTicker.MarkBasis)
                {
                    LastTicker.MarkBasis = ticker.MarkBasis;
                    isDataUpdated = true;
                }
                if (ticker.OpenInterest != null && ticker.OpenInterest != LastTicker.OpenInterest)
                {
                    LastTicker.OpenInterest = ticker.OpenInterest;
                    isDataUpdated = true;
                }
                if (ticker.FundingRate != null && ticker.FundingRate != LastTicker.FundingRate)
                {
                    LastTicker.FundingRate = ticker.FundingRate;
                    isDataUpdated = true;
                }
                // SpotIndexPrice, MarkPrice, Close, Size, Quote and PriceLimits are merged below
                // but do not set isDataUpdated, so a message that changes only these returns
                // false.
                if (ticker.SpotIndexPrice != null && ticker.SpotIndexPrice != LastTicker.SpotIndexPrice)
                {
                    LastTicker.SpotIndexPrice = ticker.SpotIndexPrice;
                }

                if (ticker.MarkPrice != null && ticker.MarkPrice != LastTicker.MarkPrice)
                {
                    LastTicker.MarkPrice = ticker.MarkPrice;
                }

                if (ticker.Timestamp != LastTicker.Timestamp)
                {
                    ticker.Timestamp = LastTicker.Timestamp;
                }

                if (ticker.Close != null && ticker.Close != LastTicker.Close)
                {
                    LastTicker.Close = ticker.Close;
                }
                if (ticker.Size != null && ticker.Size != LastTicker.Size)
                {
                    LastTicker.Size = ticker.Size;
                }
                // Quote and PriceLimits are replaced whenever they are present, with no equality
                // check.
                if (ticker.Quote != null)
                {
                    LastTicker.Quote = ticker.Quote;
                }
                if (ticker.PriceLimits != null)
                {
                    LastTicker.PriceLimits = ticker.PriceLimits;
                }
            }

            return isDataUpdated;
        }

        /// <summary>
        /// Same merge pattern as UpdateTicker over Ask, AskQty, Bid and BidQty, but these are
        /// compared with no null guard, so any differing incoming value replaces the stored one.
        /// For example, stored Bid 10 and incoming Bid 10.5 with the other three equal stores 10.5
        /// and returns true.
        /// </summary>
        internal bool UpdateQuote(DeltaVendor.Common.QuoteUpdate quote)
        {
            bool isDataUpdated = false;

            if (LastQuote == null)
            {
                LastQuote = quote;
                isDataUpdated = true;
            }
            else
            {
                if (quote.Ask != LastQuote.Ask)
                {
                    LastQuote.Ask = quote.Ask;
                    isDataUpdated = true;
                }
                if (quote.AskQty != LastQuote.AskQty)
                {
                    LastQuote.AskQty = quote.AskQty;
                    isDataUpdated = true;
                }
                if (quote.Bid != LastQuote.Bid)
                {
                    LastQuote.Bid = quote.Bid;
                    isDataUpdated = true;
                }
                if (quote.BidQty != LastQuote.BidQty)
                {
                    LastQuote.BidQty = quote.BidQty;
                    isDataUpdated = true;
                }

                if (quote.Timestamp != LastQuote.Timestamp)
                {
                    quote.Timestamp = LastQuote.Timestamp;
                }
            }

            return isDataUpdated;
        }

        /// <summary>
        /// Tracks only Price: the first value object is stored whole, and later calls copy just
        /// Price into it, returning true when it differs.
        /// </summary>
        internal bool UpdateSpotPrice(DeltaVendor.Common.PriceValue s)
        {
            bool isDataUpdated = false;

            if (LastSpotPrice == null)
            {
                LastSpotPrice = s;
                isDataUpdated = true;
            }
            else if (s.Price != LastSpotPrice.Price)
            {
                LastSpotPrice.Price = s.Price;
                isDataUpdated = true;
            }

            return isDataUpdated;
        }

        #endregion Methods
    }
}
