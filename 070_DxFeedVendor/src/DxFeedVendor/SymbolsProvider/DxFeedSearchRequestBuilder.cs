/*
 * Collects search criteria through chained calls and renders them as a query string of parameters
 * separated by ampersands, each holding comma-joined values. Name filters pass through
 * FormatFilter, which can wrap a value in asterisks and returns an empty string for null or empty
 * input, so such input adds nothing. The smart text filter and the explicit symbol list exclude
 * each other, and whichever of AddSmartSymbolFilter or AddSymbolName succeeds last wins. Values
 * are appended unescaped, so callers escape them beforehand where needed.
 */
using System;
using System.Text;
using System.Collections.Generic;

namespace DxFeedVendor.SymbolsProvider
{
    class DxFeedSearchRequestBuilder
    {
        string[] types;
        /// <summary>
        /// Smart-filter text and its result limit; they are emitted only when the text is non-empty
        /// and the limit is above zero.
        /// </summary>
        string smartSymbolFilterName;
        int smartSymbolsFilterLimit;

        /// <summary>
        /// Each list keeps already formatted values in insertion order; duplicates are kept and
        /// repeated in the output.
        /// </summary>
        readonly List<string> products;
        readonly List<string> symbolsFilterNames;
        readonly List<string> underlyingFilterNames;
        readonly List<string> expirationDates;
        readonly List<string> exchangeNames;
        readonly List<string> currentFutures;

        public DxFeedSearchRequestBuilder()
        {
            symbolsFilterNames = new List<string>();
            underlyingFilterNames = new List<string>();
            smartSymbolFilterName = string.Empty;
            products = new List<string>();
            expirationDates = new List<string>();
            exchangeNames = new List<string>();
            currentFutures = new List<string>();
        }

        /// <summary>
        /// Replaces any earlier types instead of merging them; a null or empty array leaves the
        /// TYPE parameter out.
        /// </summary>
        internal DxFeedSearchRequestBuilder SetTypes(params string[] types)
        {
            this.types = types;
            return this;
        }

        internal DxFeedSearchRequestBuilder AddProducts(string filterProductName, bool manyCharacterBefore, bool manyCharacterAfter)
        {
            var filterName = FormatFilter(filterProductName, manyCharacterBefore, manyCharacterAfter);
            if (!string.IsNullOrEmpty(filterName))
            {
                products.Add(filterName);
            }
            return this;
        }

        internal DxFeedSearchRequestBuilder AddSymbolName(string filterSymbolName, bool manyCharacterBefore, bool manyCharacterAfter)
        {
            var filterName = FormatFilter(filterSymbolName, manyCharacterBefore, manyCharacterAfter);
            if (!string.IsNullOrEmpty(filterName))
            {
                // Clearing the smart filter keeps the two symbol modes exclusive; otherwise
                // ToString would emit both the text search and a SYMBOL list.
                smartSymbolFilterName = default;
                symbolsFilterNames.Add(filterName);
            }
            return this;
        }

        internal DxFeedSearchRequestBuilder AddSmartSymbolFilter(string filterSymbolName, int limit = 100)
        {
            if (!string.IsNullOrEmpty(filterSymbolName))
            {
                // Dropping earlier SYMBOL values makes the text search the only symbol criterion.
                // The limit is stored even when it is zero or negative, and in that case ToString
                // leaves out the whole smart block.
                symbolsFilterNames.Clear();

                smartSymbolFilterName = filterSymbolName;
                smartSymbolsFilterLimit = limit;
            }
            return this;
        }

        internal DxFeedSearchRequestBuilder AddUnderlying(string filterUnderlyingName, bool manyCharacterBefore, bool manyCharacterAfter)
        {
            var filterName = FormatFilter(filterUnderlyingName, manyCharacterBefore, manyCharacterAfter);
            if (!string.IsNullOrEmpty(filterName))
            {
                underlyingFilterNames.Add(filterName);
            }
            return this;
        }

        internal DxFeedSearchRequestBuilder AddExpirationDate(DateTime expirationDate)
        {
            // Dates skip FormatFilter and never get wildcards; several calls render as
            // EXPIRATION=d1,d2.
            expirationDates.Add(expirationDate.ToString("yyyy-MM-dd"));
            return this;
        }

        internal DxFeedSearchRequestBuilder AddExchanges(string filterExchangeName, 
            bool manyCharacterBefore, bool manyCharacterAfter)
        {
            var filterName = FormatFilter(filterExchangeName, manyCharacterBefore, manyCharacterAfter);
            if (!string.IsNullOrEmpty(filterName))
            {
                exchangeNames.Add(filterName);
            }
            return this;
        }

        internal DxFeedSearchRequestBuilder AddCurrentFutures(string root)
        {
            // Roots are added verbatim, with no wildcard handling and no empty check.
            currentFutures.Add(root);
            return this;
        }

        /// <summary>
        /// Parameters come out in a fixed order whatever the call order: smart filter, TYPE,
        /// PRODUCT, SYMBOL, UNDERLYING, EXPIRATION, EXCHANGES, currentFutures. For example,
        /// SetTypes("FUTURE","SPREAD") followed by AddProducts("ES", false, false) gives
        /// TYPE=FUTURE,SPREAD&amp;PRODUCT=ES, and an empty builder gives an empty string.
        /// </summary>
        public override string ToString()
        {
            var requestBuilder = new StringBuilder();

            // Records whether anything has been appended yet, so '&' only ever goes between
            // parameters and never at the start.
            bool separatorNeeded = false;

            if (!string.IsNullOrEmpty(smartSymbolFilterName) && smartSymbolsFilterLimit > 0)
            {
                if (separatorNeeded)
                {
                    requestBuilder.Append("&");
                }
                // AddSmartSymbolFilter("abc") with the default limit yields
                // limit=100&mode=ui&text=abc.
                requestBuilder.Append($"limit={smartSymbolsFilterLimit}&mode=ui&text={smartSymbolFilterName}");
                separatorNeeded = true;
            }

            if (types?.Length > 0)
            {
                if (separatorNeeded)
                {
                    requestBuilder.Append("&");
                }
                requestBuilder.Append("TYPE=" + string.Join(",", types));
                separatorNeeded = true;
            }

            if (products.Count > 0)
            {
                if (separatorNeeded)
                {
                    requestBuilder.Append("&");
                }
                requestBuilder.Append("PRODUCT=" + string.Join(",", products));
                separatorNeeded = true;
            }

            if (symbolsFilterNames.Count > 0)
            {
                if (separatorNeeded)
                {
                    requestBuilder.Append("&");
                }
                requestBuilder.Append("SYMBOL=" + string.Join(",", symbolsFilterNames));
                separatorNeeded = true;
            }

            if (underlyingFilterNames.Count > 0)
            {
                if (separatorNeeded)
                {
                    requestBuilder.Append("&");
                }
                requestBuilder.Append("UNDERLYING=" + string.Join(",", underlyingFilterNames));
                separatorNeeded = true;
            }

            if (expirationDates.Count > 0)
            {
                if (separatorNeeded)
                {
                    requestBuilder.Append("&");
                }
                requestBuilder.Append("EXPIRATION=" + string.Join(",", expirationDates));
                separatorNeeded = true;
            }

            if (exchangeNames.Count > 0)
            {
                if (separatorNeeded)
                {
                    requestBuilder.Append("&");
                }
                requestBuilder.Append("EXCHANGES=" + string.Join(",", exchangeNames));
                separatorNeeded = true;
            }

            if (currentFutures.Count > 0)
            {
                if (separatorNeeded)
                {
                    requestBuilder.Append("&");
                }
                requestBuilder.Append("currentFutures=" + string.Join(",", currentFutures));
                separatorNeeded = true;
            }

            return requestBuilder.ToString();
        }

        /// <summary>
        /// Adds '*' on each requested side, so ("ES", true, false) gives *ES. Null or empty input
        /// gives an empty string, which every Add method reads as nothing to add.
        /// </summary>
        string FormatFilter(string filterName, bool manyCharacterBefore, bool manyCharacterAfter)
        {
            var formattedFilter = new StringBuilder();
            if (!string.IsNullOrEmpty(filterName))
            {
                if (manyCharacterBefore)
                {
                    formattedFilter.Append("*");
                }
                
                formattedFilter.Append(filterName);

                if (manyCharacterAfter)
                {
                    formattedFilter.Append("*");
                }
            }
            return formattedFilter.ToString();
        }
    }
}
