/*
 * Collects filter values through chained Where methods and renders them with ToString into the
 * query text that ProfilesReader appends to the address. Each kind of filter has its own list, or
 * its own single value for types and the exact symbol. ToString emits the non-empty ones in a
 * fixed order: symbol, instrumentTypes, symbols contains, symbols in, anywhere contains, anywhere
 * in, expiration, then reg. The value of avascript.prvd.outputEmbedded() goes between clauses, and
 * the value of avascript.prvd.useEventFunc() goes between values inside a clause. A Query with
 * nothing added renders as an empty string.
 */
using CEC;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace DxFeed.Entity.Producers
{
    internal class Query
    {
        private string[] _types;
        /// <summary>
        /// Starts empty and becomes null once WhereAllIn adds a value. An exact-symbol clause is
        /// emitted only while this is non-empty.
        /// </summary>
        private string _exactlyForSymbol;
        /// <summary>
        /// Stays 0 unless WhereSymbolIsExactlyFor sets it, and a limit of 0 or less suppresses the
        /// exact-symbol clause.
        /// </summary>
        private int _symbolResultLimit;
        private readonly List<string> _contains;
        private readonly List<string> _allIn;
        private readonly List<string> _allMatch;
        private readonly List<string> _exactly;
        private readonly List<string> _anyMatch;
        private readonly List<string> _restrictions;

        public Query()
        {
            _allIn = new List<string>();
            _allMatch = new List<string>();
            _exactlyForSymbol = string.Empty;
            _contains = new List<string>();
            _exactly = new List<string>();
            _anyMatch = new List<string>();
            _restrictions = new List<string>();
        }

        /// <summary>
        /// Filtered by type
        /// </summary>
        internal Query WhereTypeIn(params string[] types)
        {
            // Replaces any earlier types; repeated calls do not accumulate.
            _types = types;
            return this;
        }

        /// <summary>
        /// Filtered by symbol <paramref name="symbol"/>
        /// </summary>
        internal Query WhereSymbolContains(string symbol, bool quoteStart, bool quoteEnd)
        {
            // Null or empty text is ignored because Wrap returns an empty string for it.
            var value = Wrap(symbol, quoteStart, quoteEnd);
            if (!string.IsNullOrEmpty(value))
            {
                _contains.Add(value);
            }

            return this;
        }

        /// <summary>
        /// Filtered by all <paramref name="symbol"/>
        /// </summary>
        internal Query WhereAllIn(string symbol, bool quoteStart, bool quoteEnd)
        {
            // Clears the exact-symbol filter, so WhereAllIn and WhereSymbolIsExactlyFor exclude
            // each other and whichever is called last wins.
            var value = Wrap(symbol, quoteStart, quoteEnd);
            if (!string.IsNullOrEmpty(value))
            {
                _exactlyForSymbol = null;
                _allIn.Add(value);
            }

            return this;
        }

        internal Query WhereSymbolIsExactlyFor(string symbol, int limit = 100)
        {
            if (!string.IsNullOrEmpty(symbol))
            {
                // Dropping earlier symbols=in values keeps only the exact-symbol clause; a null or
                // empty symbol leaves the query unchanged.
                _allIn.Clear();
                _exactlyForSymbol = symbol;
                _symbolResultLimit = limit;
            }

            return this;
        }

        internal Query WhereMatch(string text, bool quoteStart, bool quoteEnd)
        {
            var value = Wrap(text, quoteStart, quoteEnd);
            if (!string.IsNullOrEmpty(value))
            {
                _allMatch.Add(value);
            }
            return this;
        }

        internal Query WhereCreatedOn(DateTime date)
        {
            // Unlike the Wrap-based methods, this always adds a value.
            _exactly.Add(date.ToString("yyyyMMdd'T'HHmmss'Z'"));
            return this;
        }

        /// <summary>
        /// Values go to the expiration=anyOf clause.
        /// </summary>
        internal Query WhereExpiresOn(string expiration, bool quoteStart, bool quoteEnd)
        {
            var value = Wrap(expiration, quoteStart, quoteEnd);
            if (!string.IsNullOrEmpty(value))
            {
                _anyMatch.Add(value);
            }

            return this;
        }

        internal Query WhereRestricted(string restriction)
        {
            // Added without checks, so a null or empty restriction still produces a reg clause;
            // string.Join renders null as empty.
            _restrictions.Add(restriction);

            return this;
        }

        public override string ToString()
        {
            var sb = new StringBuilder();
            // The flag is set once any clause has been written, so the clause separator is placed
            // between clauses and never before the first one.
            var flag = false;

            // Apply filter for symbol
            if (!string.IsNullOrEmpty(_exactlyForSymbol) && _symbolResultLimit > 0)
            {
                if (flag)
                {
                    sb.Append(avascript.prvd.outputEmbedded());
                }

                sb.Append($"symbol={_symbolResultLimit}({_exactlyForSymbol}");
                flag = true;
            }

            // Apply filter for instrument type
            if (_types != null && _types.Length > 0)
            {
                if (flag)
                {
                    sb.Append(avascript.prvd.outputEmbedded());
                }

                // For example, WhereTypeIn("OPTION", "STOCK_OPTION") renders both names joined by
                // the useEventFunc value after the select( text.
                sb.Append($"instrumentTypes=select({string.Join(avascript.prvd.useEventFunc(), _types)}");
                flag = true;
            }

            // Apply filter for symbols, containing a substring
            if (_contains.Count > 0)
            {
                if (flag)
                {
                    sb.Append(avascript.prvd.outputEmbedded());
                }

                sb.Append($"symbols=contains({string.Join(avascript.prvd.useEventFunc(), _contains)}");
                flag = true;
            }

            // Apply filter for exact match of symbols
            if (_allIn.Count > 0)
            {
                if (flag)
                {
                    sb.Append(avascript.prvd.outputEmbedded());
                }

                sb.Append($"symbols=in({string.Join(avascript.prvd.useEventFunc(), _allIn)}");
                flag = true;
            }


            // Apply filter for a substring matching anywhere in any text field
            if (_allMatch.Count > 0)
            {
                if (flag)
                {
                    sb.Append(avascript.prvd.outputEmbedded());
                }

                // For example, new Query().WhereTypeIn("OPTION").WhereMatch("AAPL", false, false)
                // renders the instrumentTypes clause first, then the outputEmbedded value, then
                // anywhere=contains( followed by AAPL.
                sb.Append($"anywhere=contains({string.Join(avascript.prvd.useEventFunc(), _allMatch)}");
                flag = true;
            }

            // Apply filter for an exact match of other fields
            if (_exactly.Count > 0)
            {
                if (flag)
                {
                    sb.Append(avascript.prvd.outputEmbedded());
                }

                sb.Append($"anywhere=in({string.Join(avascript.prvd.useEventFunc(), _exactly)}");
                flag = true;
            }

            // Apply filter for the expiration attribute for the options and futures instruments
            if (_anyMatch.Count > 0)
            {
                if (flag)
                {
                    sb.Append(avascript.prvd.outputEmbedded());
                }

                sb.Append($"expiration=anyOf({string.Join(avascript.prvd.useEventFunc(), _anyMatch)}");
                flag = true;
            }

            // Apply filter for a group of fields
            if (_restrictions.Count > 0)
            {
                if (flag)
                {
                    sb.Append(avascript.prvd.outputEmbedded());
                }

                sb.Append($"reg={string.Join(avascript.prvd.useEventFunc(), _restrictions)}");
                flag = true;
            }

            return sb.ToString();
        }

        /// <summary>
        /// Returns an empty string for null or empty text whatever the flags. Otherwise it puts the
        /// value of avascript.prvd.outputChrif() before the text, after it, or both, as the flags
        /// ask.
        /// </summary>
        private string Wrap(string text, bool quoteStart, bool quoteEnd)
        {
            var sb = new StringBuilder();
            if (!string.IsNullOrEmpty(text))
            {
                if (quoteStart)
                {
                    sb.Append(avascript.prvd.outputChrif());
                }

                sb.Append(text);

                if (quoteEnd)
                {
                    sb.Append(avascript.prvd.outputChrif());
                }
            }

            return sb.ToString();
        }
    }
}
