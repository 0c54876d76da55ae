/*
 * Answers the ProfilesReader lookups from an in-memory dictionary of every profile, filled by one
 * full read. CacheAllSymbols must run first and must return at least one profile, or SymbolsCache
 * stays null and the overrides that read it throw. SingleSymbol always falls through to a network
 * read. FindExactlySymbol goes to the network only on a cache miss. The other lookups scan all
 * cached values with exact, case-sensitive comparisons on product, symbol or underlying, except
 * FindSymbol, which matches substrings with no regard to case.
 */
using com.dxfeed.ipf;
using DxFeed.Entity.Dtos;
using DxFeed.Entity.Utils;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using TradingPlatform.BusinessLayer;

namespace DxFeed.Entity.Producers
{
    internal class ProfilesReaderCache : ProfilesReader
    {
        /// <summary>
        /// Keyed by each profile's symbol with the default case-sensitive string comparer, and null
        /// until CacheAllSymbols succeeds.
        /// </summary>
        public Dictionary<string, InstrumentProfile> SymbolsCache { get; private set; }

        public ProfilesReaderCache(string address, string user, string password) : base(address, user, password)
        {
        }

        /// <summary>
        /// Load instruments data from IPF file into the local folder
        /// Save local IPF file content into cache dictionary
        /// </summary>
        /// <param name="cancellationToken"></param>
        internal void CacheAllSymbols(CancellationToken cancellationToken)
        {
            // An empty Query reads the full list. If two profiles share a symbol, ToDictionary
            // throws and the cache is left as it was.
            var symbols = Read(new Query(), cancellationToken);
            if (symbols.Count > 0)
            {
                SymbolsCache = symbols.ToDictionary(e => e.GetSymbol(), e => e);
            }
        }

        /// <summary>
        /// A profile is kept when its symbol or description contains the text with no regard to
        /// case and at least one of its instrument types appears in instrumentTypes. An empty
        /// instrumentTypes array therefore matches nothing.
        /// </summary>
        internal override IList<InstrumentProfile> FindSymbol(string symbol, string[] instrumentTypes, CancellationToken cancellationToken)
        {
            var list = new List<InstrumentProfile>();
            foreach (var p in SymbolsCache.Values)
            {
                if (p.GetSymbol().Contains(symbol, StringComparison.InvariantCultureIgnoreCase) 
                    || p.GetDescription().Contains(symbol, StringComparison.InvariantCultureIgnoreCase))
                {
                    if (p.GetInstrumentTypes().Intersect(instrumentTypes).Count() > 0)
                    {
                        list.Add(p);
                    }
                }
            }

            return list;
        }

        internal override IList<InstrumentProfile> FindAllSymbols(string[] symbols, CancellationToken cancellationToken)
        {
            var result = new List<InstrumentProfile>();
            // Every type present in the cache is passed, so FindSymbol above filters on no type.
            var instrumentTypes = SymbolsCache.Values.SelectMany(p => p.GetInstrumentTypes()).Distinct().ToArray();
            // Only the first substring match per requested symbol is kept, chosen by dictionary
            // order. Symbols with no match are skipped, so the result can be shorter than the
            // input and does not line up with it by index.
            foreach (var sym in symbols)
            {
                var resultSymbols = FindSymbol(sym, instrumentTypes, cancellationToken);
                var profile = resultSymbols?.FirstOrDefault();
                if (profile is not null)
                {
                    result.Add(profile);
                }
            }

            return result;
        }

        /// <summary>
        /// Unlike the base method, options are matched by an exact product name and not by a symbol
        /// substring.
        /// </summary>
        internal override IList<InstrumentProfile> FindAllSymbols(string[] symbols, bool onlyStockOption, CancellationToken cancellationToken)
        {
            var result = new List<InstrumentProfile>();
            foreach (var profile in SymbolsCache.Values.ToList())
            {
                var ty = profile.GetTypeName();
                // The && binds tighter than ||, so OPTION always passes and STOCK_OPTION passes
                // only when onlyStockOption is set.
                if (ty.Equals("OPTION") || onlyStockOption && ty.Equals("STOCK_OPTION"))
                {
                    if (symbols.Contains(profile.GetProduct()))
                    {
                        result.Add(profile);
                        // The continue keeps a profile that matched as an option from being
                        // checked again against the equity rule.
                        continue;
                    }
                }

                if (ty.Equals("EQUITY") && symbols.Contains(profile.GetSymbol()))
                {
                    result.Add(profile);
                }
            }

            return result;
        }

        /// <summary>
        /// The cache is not consulted; the lookup is always a network read through the base class.
        /// </summary>
        internal override InstrumentProfile SingleSymbol(string symbol, CancellationToken cancellationToken)
        {
            return base.SingleSymbol(symbol, cancellationToken);
        }

        /// <summary>
        /// Unlike the base method, each Expiration here has an empty Instruments list, and
        /// expirations of zero or less are not filtered out.
        /// </summary>
        internal override IList<Expiration> GetOptionExpirations(string symbol, string exchange, CancellationToken cancellationToken)
        {
            var list = new List<Expiration>();
            foreach (var profile in SymbolsCache.Values.ToList())
            {
                // Apply filter for instrument type
                if (profile.GetSymbolType() == SymbolType.Options && profile.GetUnderlying().Equals(symbol))
                {
                    list.Add(new Expiration()
                    {
                        Date = ((long)profile.GetExpiration()).UnixTimeToDateTime(),
                        Instruments = new List<InstrumentProfile>()
                    });
                }
            }

            // DistinctBy keeps the first entry for each date and drops the others, so each date
            // appears once.
            return list.DistinctBy(x => x.Date).ToList();
        }

        /// <summary>
        /// Returns options on the underlying whose expiration, converted to a DateTime, falls on
        /// the given day.
        /// </summary>
        internal override IList<InstrumentProfile> GetOptionSymbolsByDate(string symbol, DateTime date, CancellationToken cancellationToken)
        {
            var list = new List<InstrumentProfile>();
            foreach (var profile in SymbolsCache.Values.ToList())
            {
                // Apply filter for instrument type
                if (profile.GetSymbolType() == SymbolType.Options && profile.GetUnderlying().Equals(symbol))
                {
                    var createdOn = ((long)profile.GetExpiration()).UnixTimeToDateTime();
                    // The Date part has no time, so this equality holds only when the date
                    // argument is also at midnight. Any time of day on the argument makes every
                    // comparison fail.
                    if (createdOn.Date.Equals(date))
                    {
                        list.Add(profile);
                    }
                }
            }

            return list;
        }

        internal override InstrumentProfile FindExactlySymbol(string symbol, CancellationToken cancellationToken)
        {
            // Exact, case-sensitive key lookup; on a miss the symbol goes to the network through
            // the base method.
            if (SymbolsCache.TryGetValue(symbol, out var value))
            {
                return value;
            }

            return base.FindExactlySymbol(symbol, cancellationToken);
        }

        internal bool SymbolExists(InstrumentProfile symbol)
        {
            // Returns true when any cached profile has this profile's symbol as its underlying.
            // The check is a linear scan of the whole cache.
            return SymbolsCache.Any(x => x.Value.GetUnderlying().Equals(symbol.GetSymbol()));
        }
    }
}
