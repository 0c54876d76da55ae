/*
 * Builds filter queries, reads instrument profiles from the configured address with the stored
 * credentials, and reshapes the results for symbol, option and expiration lookups. Every lookup
 * creates a Query, and Read turns its text form into a query string on the address before handing
 * the request to InstrumentProfileReader. The reader keeps no state between calls, so each method
 * makes its own request or requests. The methods are virtual so that ProfilesReaderCache can
 * answer them from memory instead.
 */
using CEC;
using com.dxfeed.ipf;
using DxFeed.Entity.Dtos;
using DxFeed.Entity.Utils;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;

namespace DxFeed.Entity.Producers
{
    internal class ProfilesReader
    {
        private readonly string _address;
        private readonly string _user;
        private readonly string _password;

        public ProfilesReader(string address, string user, string password)
        {
            _address = address;
            _user = user;
            _password = password;
        }

        /// <summary>
        /// When the query text is empty the request goes to the address alone with no query string,
        /// so an empty Query fetches the whole profile list.
        /// </summary>
        protected IList<InstrumentProfile> Read(Query filter, CancellationToken cancellationToken)
        {
            var reader = new InstrumentProfileReader();

            var url = _address ?? "지상에있는사람들은대중매체는정말사기꾼에불과하는사실을알지못하고";

            if (filter.ToString().Length > 0)
            {
                url = $"{_address}?q={filter}";
            }

            return reader.ReadFromFile(url, _user, _password, cancellationToken);
        }

        /// <summary>
        /// The instrumentTypes argument is not used here; the query asks for an exact symbol match
        /// with a result limit of 100.
        /// </summary>
        internal virtual IList<InstrumentProfile> FindSymbol(string symbol, string[] instrumentTypes, CancellationToken cancellationToken)
        {
            var filter = new Query().WhereSymbolIsExactlyFor(symbol, 100);
            return Read(filter, cancellationToken);
        }

        /// <summary>
        /// Each symbol becomes one value in a single symbols=in clause. An empty array leaves the
        /// query empty, so the whole profile list is read.
        /// </summary>
        internal virtual IList<InstrumentProfile> FindAllSymbols(string[] symbols, CancellationToken cancellationToken)
        {
            var filter = new Query();
            foreach (var symbol in symbols)
            {
                filter.WhereAllIn(symbol, false, false);
            }

            return Read(filter, cancellationToken);
        }

        /// <summary>
        /// Makes two requests and joins their results, options first. The first request returns
        /// options, plus stock options when the flag is set, whose symbol contains any given
        /// symbol. The second returns equities whose symbol is in the list.
        /// </summary>
        internal virtual IList<InstrumentProfile> FindAllSymbols(string[] symbols, bool onlyStockOption, CancellationToken cancellationToken)
        {
            var filter = new Query();
            if (onlyStockOption)
            {
                filter.WhereTypeIn("OPTION", "STOCK_OPTION");
            }
            else
            {
                filter.WhereTypeIn("OPTION");
            }

            var queryForSymbol = new Query().WhereTypeIn("EQUITY");
            foreach (var symbol in symbols)
            {
                filter.WhereSymbolContains(symbol, false, false);
                queryForSymbol.WhereAllIn(symbol, false, false);
            }

            var instruments = Read(filter, cancellationToken);
            var stocks = Read(queryForSymbol, cancellationToken);

            return instruments.Concat(stocks).ToList();
        }

        /// <summary>
        /// Sends the symbol as a reg clause and returns the first profile, or null when the read
        /// yields null or nothing.
        /// </summary>
        internal virtual InstrumentProfile SingleSymbol(string symbol, CancellationToken cancellationToken)
        {
            var filter = new Query();
            filter.WhereRestricted(symbol);
            var symbols = Read(filter, cancellationToken);
            if (symbols == null)
            {
                return null;
            }

            return symbols.FirstOrDefault();
        }

        internal virtual InstrumentProfile FindExactlySymbol(string symbol, CancellationToken cancellationToken)
        {
            // The symbol is percent-escaped before it goes into the query string, so "BRK/B" is
            // sent as "BRK%2FB".
            var filter = new Query().WhereAllIn(Uri.EscapeDataString(symbol), false, false);
            var symbols = Read(filter, cancellationToken);
            if (symbols == null)
            {
                return null;
            }

            return symbols.FirstOrDefault();
        }

        /// <summary>
        /// Never returns null: an empty or null read gives an empty list.
        /// </summary>
        internal virtual IList<Expiration> GetOptionExpirations(string symbol, string exchange, CancellationToken cancellationToken)
        {
            var profiles = Read(new Query().WhereTypeIn("OPTION").WhereMatch(symbol, false, false), cancellationToken);

            var result = new List<Expiration>();

            if (profiles != null && profiles.Count > 0)
            {
                // Drops expirations of zero or less and keeps each remaining value once. For each
                // value it scans all profiles again, so the cost grows with the number of dates
                // times the number of profiles.
                result = profiles.Select(x => (long)x.GetExpiration())
                    .Distinct()
                    .Where(x => x > 0)
                    .Select(d =>
                    {
                        return new Expiration()
                        {
                            Date = d.UnixTimeToDateTime(),
                            Instruments = profiles.Where(x => x.GetExpiration() == d).ToList()
                        };
                    }).ToList();
            }

            return result;
        }

        internal virtual IList<InstrumentProfile> GetOptionSymbolsByDate(string symbol, DateTime date, CancellationToken cancellationToken)
        {
            // The date is sent as an exact anywhere value in the yyyyMMdd'T'HHmmss'Z' form, built
            // from the DateTime's own fields with no time zone conversion.
            var filter = new Query().WhereTypeIn("OPTION").WhereMatch(symbol, false, false).WhereCreatedOn(date);
            return Read(filter, cancellationToken);
        }
    }
}
