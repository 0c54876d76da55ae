/*
 * Describes one tradable symbol read from JSON. Setting SymbolId splits the string on underscores
 * into a query type, base asset and quote asset. SymbolType and Name are computed from those parts
 * on every read, and the numeric limits stay null when absent.
 */
namespace Unbroken.WooXVendor
{
    using System;

    using Newtonsoft.Json;

    internal class ClientGetHostSymbolInfoData
    {
        /// <summary>
        /// Set only through the SymbolId setter and read by SymbolType.
        /// </summary>
        private string symbolId;
        private string queryType;

        [JsonProperty("symbol")]
        public string SymbolId
        {
            get { return symbolId; }
            set
            {
                symbolId = value;

                // Split always yields at least one part, so the first check always passes; "A_B_C"
                // gives query type A, base B and quote C, and extra parts are ignored. A null
                // value throws here.
                var nameParts = value.Split('_');
                if (nameParts.Length > 0)
                    queryType = nameParts[0];
                if (nameParts.Length > 1)
                    BaseAsset = nameParts[1];
                if (nameParts.Length > 2)
                    QuoteAsset = nameParts[2];
            }
        }

        [JsonProperty("quote_min")]
        public double? QuoteMin { get; set; }

        [JsonProperty("quote_max")]
        public double? QuoteMax { get; set; }

        [JsonProperty("quote_tick")]
        public double? QuoteTick { get; set; }

        [JsonProperty("base_min")]
        public double? BaseMin { get; set; }

        [JsonProperty("base_max")]
        public double? BaseMax { get; set; }

        [JsonProperty("base_tick")]
        public double? BaseTick { get; set; }

        [JsonProperty("min_notional")]
        public double? MinNotional { get; set; }

        [JsonProperty("price_range")]
        public double? PriceRange { get; set; }

        [JsonProperty("price_scope")]
        public double? PriceScope { get; set; }

        /// <summary>
        /// Not nullable, so a missing key reads as 0.
        /// </summary>
        [JsonProperty("is_stable")]
        public int IsStable { get; set; }

        public SymbolType SymbolType
        {
            get
            {
                // Only the two QueryTypeName constants are recognised; any other first part,
                // including one from a symbol without underscores, gives UNKNOWN.
                switch (queryType)
                {
                    case QueryTypeName.SPOT:
                        return SymbolType.Crypto;

                    case QueryTypeName.PERP_FUTURES:
                        return SymbolType.Futures;

                    default:
                        return SymbolType.UNKNOWN;
                }
            }
        }

        public string BaseAsset { get; private set; }

        public string QuoteAsset { get; private set; }

        /// <summary>
        /// Joins base and quote with the shared separator, adding the futures suffix only for
        /// futures symbols; an unset asset formats as empty text.
        /// </summary>
        public string Name
        {
            get
            {
                if (this.SymbolType == SymbolType.Futures)
                    return $"{BaseAsset}{Constants.NameSeparator}{QuoteAsset}{Constants.NameFuturesSuffix}";
                return $"{BaseAsset}{Constants.NameSeparator}{QuoteAsset}";
            }
        }
    }
}
