/*
 * Keeps per-symbol feed state: the symbol, the latest trade, quote and market detail, and a
 * two-way map between feed types and message keys with optional stream metadata per key. Feeds are
 * added, checked, removed and looked up by feed type or by message key, and one call clears
 * everything.
 */
using System.Collections.Generic;

namespace 낰;

internal class SymbolFeedRegistry<TSymbol> where TSymbol : 낣.낣낙
    {
        private TSymbol _symbol;
        private HuobiTradeTick _lastTrade;
        private 낣.HuobiQuoteBase _lastQuote;
        private 낣.낣낿 _marketDetail;
        /// <summary>
        /// The three dictionaries are kept in step by the add and remove methods; Count reports the
        /// feed-type side only.
        /// </summary>
        private readonly IDictionary<낰냅, string> _keysByFeed;
        private readonly IDictionary<string, 낰냅> _feedsByKey;
        private readonly IDictionary<string, StreamConnectionManager.Models.StreamMetadata> _metadataByKey;

        internal TSymbol Symbol
        {
            get
            {
                return _symbol;
            }
            private set
            {
                _symbol = value;
            }
        }
        internal int Count
        {
            get
            {
                return _keysByFeed.Count;
            }
        }
        internal HuobiTradeTick LastTrade
        {
            get
            {
                return _lastTrade;
            }
            set
            {
                _lastTrade = value;
            }
        }
        internal 낣.HuobiQuoteBase LastQuote
        {
            get
            {
                return _lastQuote;
            }
            set
            {
                _lastQuote = value;
            }
        }
        internal 낣.낣낿 MarketDetail
        {
            get
            {
                return _marketDetail;
            }
            set
            {
                _marketDetail = value;
            }
        }

        public SymbolFeedRegistry(TSymbol symbol)
        {
            Symbol = symbol;
            _keysByFeed = new Dictionary<낰냅, string>();
            _feedsByKey = new Dictionary<string, 낰냅>();
            _metadataByKey = new Dictionary<string, StreamConnectionManager.Models.StreamMetadata>();
        }

        /// <summary>
        /// Overwrites existing entries for the same feed type and the same message key; metadata
        /// defaults to null and is stored even when null, so the metadata lookup then succeeds and
        /// returns null.
        /// </summary>
        internal void 낿(낰냅 feedType, string messageKey, StreamConnectionManager.Models.StreamMetadata streamMetadata = null)
        {
            _keysByFeed[feedType] = messageKey;
            _feedsByKey[messageKey] = feedType;
            _metadataByKey[messageKey] = streamMetadata;
        }

        internal bool 낿(낰냅 feedType)
        {
            return _keysByFeed.ContainsKey(feedType);
        }

        /// <summary>
        /// Removing an unknown feed type does nothing; otherwise the feed type, its key and that
        /// key's metadata are removed together.
        /// </summary>
        internal void 낒(낰냅 feedType)
        {
            string messageKey;
            if (!_keysByFeed.TryGetValue(feedType, out messageKey))
            {
                return;
            }
            _keysByFeed.Remove(feedType);
            _feedsByKey.Remove(messageKey);
            _metadataByKey.Remove(messageKey);
        }

        /// <summary>
        /// Returns the feed type the message key was last registered for.
        /// </summary>
        internal bool 낿(string messageKey, out 낰냅 feedType)
        {
            return _feedsByKey.TryGetValue(messageKey, out feedType);
        }

        internal bool 낿(string messageKey, out StreamConnectionManager.Models.StreamMetadata streamMetadata)
        {
            return _metadataByKey.TryGetValue(messageKey, out streamMetadata);
        }

        /// <summary>
        /// Empties all maps and clears the symbol and cached market data; feeds can be added again
        /// afterwards, but Symbol stays default because only the constructor and this method assign
        /// it.
        /// </summary>
        internal void 낿()
        {
            _keysByFeed.Clear();
            _feedsByKey.Clear();
            _metadataByKey.Clear();
            Symbol = default(TSymbol);
            LastTrade = null;
            LastQuote = null;
            MarketDetail = null;
        }
    }
