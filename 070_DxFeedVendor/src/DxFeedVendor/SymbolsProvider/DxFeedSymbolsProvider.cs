/*
 * Answers instrument searches by turning each request into a builder query and reading profiles
 * from the IPF host with InstrumentProfileReader and the stored credentials. Every query method in
 * the base class composes a DxFeedSearchRequestBuilder and hands it to the protected
 * SearchSymbols. The fixed-symbol subclass reads the whole listing once into SymbolsCache and
 * answers most queries in memory, so LoadSymbolsCache must run before those overrides. It still
 * goes to the host for symbols missing from the cache and for active futures contracts.
 * GetOptionSeriesResult pairs an expiration date with the instruments that expire on it.
 */
using System;
using System.Threading;
using System.Linq;
using System.Collections.Generic;

using Newtonsoft.Json;

using com.dxfeed.ipf;

using DxFeedVendor.Utils;

using TradingPlatform.BusinessLayer;

namespace DxFeedVendor.SymbolsProvider
{
    class DxFeedSymbolsProvider
    {
        /// <summary>
        /// Host and credentials are fixed at construction and passed to every remote read.
        /// </summary>
        readonly string ipfHost;
        readonly string user;
        readonly string password;

        public DxFeedSymbolsProvider(string ipfHost, string user, string password)
        {
            this.ipfHost = ipfHost;
            this.user = user;
            this.password = password;
        }
        /// <summary>
        /// Every remote query from both classes passes through this method.
        /// </summary>
        protected IList<InstrumentProfile> SearchSymbols(DxFeedSearchRequestBuilder requestBuilder, CancellationToken token)
        {
            var reader = new InstrumentProfileReader();

            // A non-empty query is attached after '?', so host h with SYMBOL=X becomes h?SYMBOL=X;
            // an empty builder requests the bare host.
            var finalRequst = (requestBuilder.ToString().Length > 0) ? $"{ipfHost}?{requestBuilder}" : $"{ipfHost ?? ""}";

            return reader.ReadFromFile(finalRequst, user, password, token);
        }

        internal virtual IList<InstrumentProfile> SearchSymbols(string filterSymbolName, string[] exchangeIds, CancellationToken token)
        {
            // The text is escaped here because the builder appends it as given. A null filter
            // leaves the builder empty, so the request goes to the bare host.
            var builder = new DxFeedSearchRequestBuilder().AddSmartSymbolFilter(filterSymbolName == null ? null : Uri.EscapeDataString(filterSymbolName));
            return SearchSymbols(builder, token);
        }

        internal virtual IList<InstrumentProfile> SearchSymbols(string[] symbolIDs, CancellationToken token)
        {
            var builder = new DxFeedSearchRequestBuilder();

            // Each ID becomes an exact SYMBOL value with no wildcards; all of them are
            // comma-joined into one request.
            foreach (var symbol in symbolIDs)
            {
                builder.AddSymbolName(symbol, false, false);
            }

            return SearchSymbols(builder, token);
        }

        /// <summary>
        /// Sends two requests: contracts whose PRODUCT is one of the roots, and PRODUCT-type
        /// profiles whose SYMBOL is a root. Contracts come first in the combined list.
        /// </summary>
        internal virtual IList<InstrumentProfile> GetFutureContracts(string[] roots, 
            bool withSpreads, CancellationToken cancellationToken)
        {
            var contractsBuilder = new DxFeedSearchRequestBuilder();
            if (withSpreads)
            {
                contractsBuilder.SetTypes("FUTURE", "SPREAD");
            } 
            else
            {
                contractsBuilder.SetTypes("FUTURE");
            }

            var rootsBuilder = new DxFeedSearchRequestBuilder().SetTypes("PRODUCT");

            foreach (var symbol in roots)
            {
                contractsBuilder.AddProducts(symbol, false, false);
                rootsBuilder.AddSymbolName(symbol, false, false);
            }

            var contracts = SearchSymbols(contractsBuilder, cancellationToken);
            var rootContracts = SearchSymbols(rootsBuilder, cancellationToken);

            return contracts.Concat(rootContracts).ToList();
        }

        /// <summary>
        /// Queries currentFutures for the root and returns the first profile, or null when nothing
        /// comes back.
        /// </summary>
        internal virtual InstrumentProfile GetActiveFuturesContract(string root, CancellationToken token)
        {
            var builder = new DxFeedSearchRequestBuilder();
            builder.AddCurrentFutures(root);

            var result = SearchSymbols(builder, token);
            return result?.FirstOrDefault();
        }

        internal virtual InstrumentProfile GetNonFixedSymbol(string symbolId, CancellationToken cancellationToken)
        {
            var builder = new DxFeedSearchRequestBuilder().AddSymbolName(Uri.EscapeDataString(symbolId), false, false);

            var result = SearchSymbols(builder, cancellationToken);
            return result?.FirstOrDefault();
        }

        internal virtual IList<GetOptionSeriesResult> GetOptionSeries(string underlierId, string exchangeId, CancellationToken cancellationToken)
        {
            var builder = new DxFeedSearchRequestBuilder().SetTypes("OPTION").AddUnderlying(underlierId, false, false);

            var responce = SearchSymbols(builder, cancellationToken);
            var result = new List<GetOptionSeriesResult>();

            if (responce != null && responce.Count > 0)
            {
                // Groups the response by expiration. Each distinct positive expiration becomes one
                // entry holding every profile with that expiration, and expirations of zero or
                // below are dropped. A null or empty response gives an empty list.
                result = responce.Select(ip => ip.GetExpiration()).Distinct().Where(e => e > 0).
                    Select(e => new GetOptionSeriesResult()
                    {
                        Date = e.ToDxFeedDateTime(),
                        Instruments = responce.Where(ip => ip.GetExpiration() == e).ToList()
                    }).ToList();
            }
            return result;
        }

        internal virtual IList<InstrumentProfile> GetStrikes(string underlierId, DateTime expirationDate, CancellationToken cancellationToken)
        {
            var builder = new DxFeedSearchRequestBuilder().SetTypes("OPTION").AddUnderlying(underlierId, false, false).AddExpirationDate(expirationDate);
            return SearchSymbols(builder, cancellationToken);
        }
    }

    /// <summary>
    /// Serves searches from SymbolsCache, which LoadSymbolsCache fills; only GetNonFixedSymbol
    /// misses and GetActiveFuturesContract still reach the host.
    /// </summary>
    class DxFeedFixedSymbolsProvider : DxFeedSymbolsProvider
    {
        /// <summary>
        /// Keyed by GetSymbol(); only LoadSymbolsCache assigns it.
        /// </summary>
        public Dictionary<string, InstrumentProfile> SymbolsCache { get; private set; }

        public DxFeedFixedSymbolsProvider(string ipfHost, string user, string password) : base(ipfHost, user, password) { }

        internal void LoadSymbolsCache(CancellationToken token)
        {
            // An empty builder renders as an empty string, so this reads the host's full listing.
            // A repeated symbol makes ToDictionary throw, and an empty response leaves
            // SymbolsCache as it was.
            var responce = SearchSymbols(new DxFeedSearchRequestBuilder(), token);
            if (responce.Count > 0)
            {
                this.SymbolsCache =
                    responce.ToDictionary(k => k.GetSymbol(),
                        v => v);
            }
        }

        internal override IList<InstrumentProfile> SearchSymbols(string filterSymbolName, string[] exchangeIds, CancellationToken token)
        {
            var result = new List<InstrumentProfile>();
            foreach (var symbol in this.SymbolsCache.Values)
            {
                // Case-insensitive substring match on either the symbol or the description, so
                // "es" matches "ES" and any description containing it.
                if (symbol.GetSymbol().Contains(filterSymbolName, StringComparison.InvariantCultureIgnoreCase) ||
                    symbol.GetDescription().Contains(filterSymbolName, StringComparison.InvariantCultureIgnoreCase))
                {
                    // An empty exchange list accepts every exchange, so the symbol-ID overload,
                    // which passes an empty array, matches on symbol and description alone.
                    if (exchangeIds.Length == 0 || (symbol.GetAvailableExchanges().Intersect(exchangeIds)).Count() > 0)
                    {
                        result.Add(symbol);
                    }
                }
            }
            return result;
        }

        internal override IList<InstrumentProfile> SearchSymbols(string[] symbolIDs, CancellationToken token)
        {
            var result = new List<InstrumentProfile>();
            var exchanges = new string[0];

            foreach (var symbolID in symbolIDs)
            {
                // Reuses the in-memory text search, so the chosen profile is the first cache entry
                // whose symbol or description contains the ID, which is not necessarily an exact
                // key match. IDs with no match are skipped.
                var responce = SearchSymbols(symbolID, exchanges, token);
                var symbol = responce?.FirstOrDefault();
                if (!(symbol is null))
                {
                    result.Add(symbol);
                }
            }
            return result;
        }

        /// <summary>
        /// Applies the same criteria as the base query in one pass over the cache. The continue
        /// keeps a matched contract from also being checked as a product. Results follow cache
        /// enumeration order rather than putting contracts first.
        /// </summary>
        internal override IList<InstrumentProfile> GetFutureContracts(string[] roots, bool withSpreads, CancellationToken cancellationToken)
        {
            var result = new List<InstrumentProfile>();

            foreach (var symbol in this.SymbolsCache.Values.ToList())
            {
                var type = symbol.GetTypeName();

                if (type.Equals("FUTURE") || (withSpreads && type.Equals("SPREAD")))
                {
                    if (roots.Contains(symbol.GetProduct()))
                    {
                        result.Add(symbol);
                        continue;
                    }
                }

                if (type.Equals("PRODUCT"))
                {
                    if (roots.Contains(symbol.GetSymbol()))
                    {
                        result.Add(symbol);
                    }
                }
            }
            return result;
        }

        internal override InstrumentProfile GetNonFixedSymbol(string symbolId, CancellationToken cancellationToken)
        {
            // An exact key hit avoids a network call; on a miss the base method queries the host.
            if (this.SymbolsCache.TryGetValue(symbolId, out var symbol))
            {
                return symbol;
            }
            return base.GetNonFixedSymbol(symbolId, cancellationToken);
        }

        internal override IList<GetOptionSeriesResult> GetOptionSeries(string underlierId, string exchangeId, CancellationToken cancellationToken)
        {
            var result = new List<GetOptionSeriesResult>();

            // Builds one entry per distinct converted expiration date by checking the dates
            // already collected. Unlike the base method, the Instruments lists here stay empty.
            foreach (var symbol in this.SymbolsCache.Values.ToList())
            {
                if (symbol.GetSymbolType() == SymbolType.Options && symbol.GetUnderlying().Equals(underlierId))
                {
                    var date = symbol.GetExpiration().ToDxFeedDateTime();
                    if (result.Any(r => r.Date == date))
                    {
                        continue;
                    }

                    result.Add(new GetOptionSeriesResult()
                    {
                        Date = date,
                        Instruments = new List<InstrumentProfile>()
                    });
                }
            }
            return result.Distinct().ToList();
        }

        internal override IList<InstrumentProfile> GetStrikes(string underlierId, DateTime expirationDate, CancellationToken cancellationToken)
        {
            var result = new List<InstrumentProfile>();
            
            foreach (var symbol in this.SymbolsCache.Values.ToList())
            {
                if (symbol.GetSymbolType() == SymbolType.Options && symbol.GetUnderlying().Equals(underlierId))
                {
                    var expirationForInstrument = symbol.GetExpiration().ToDxFeedDateTime();
                    // Compares only the calendar date of the instrument's expiration, so a match
                    // requires expirationDate itself to carry no time of day.
                    if (expirationForInstrument.Date.Equals(expirationDate))
                    {
                        result.Add(symbol);
                    }
                }
            }
            return result;
        }

        internal override InstrumentProfile GetActiveFuturesContract(string root, CancellationToken token)
        {
            // Always queries the host; the cache is not used for the active contract.
            return base.GetActiveFuturesContract(root, token);
        }

        internal bool HasOptions(InstrumentProfile symbol)
        {
            // True when any cached profile names this symbol as its underlying.
            return this.SymbolsCache.Any(s => s.Value.GetUnderlying().Equals(symbol.GetSymbol()));
        }
    }

    /// <summary>
    /// One option expiration date together with the instruments that expire on it.
    /// </summary>
    class GetOptionSeriesResult
    {
        public DateTime Date { get; set; }
        public IList<InstrumentProfile> Instruments { get; set; }
    }
}
