/*
 * Describes one instrument from the instrument list, mapping JSON keys such as symbol and
 * inst_type onto properties and deriving type flags from the instrument type string. The three
 * type constants are compared exactly, so IsValidSymbol accepts only perpetual swaps, futures and
 * indices and rejects any other type. The quote currency is normalized through the inherited
 * FormatCurrencyName, and two members, Funding and Leverage, are never read from JSON and must be
 * filled in by other code after deserialization.
 */
using Newtonsoft.Json;

namespace CryptoComVendor.API.Objects {

    internal class CryptoComSymbol : Common.CryptoComBaseData, ICryptoComSymbolInfo, ICryptoComInstrument {
        #region Constants
        internal const string PerpetualSymbolType = "PERPETUAL_SWAP";
        internal const string FutureSymbolType = "FUTURE";
        internal const string IndexSymbolType = "INDEX";
        #endregion
        #region Properties
        /// <summary>
        /// The identifier comes from the JSON key symbol, not instrument_name as on orders and
        /// positions.
        /// </summary>
        [JsonProperty("symbol")]
        public string Id {
            get => id;
            set => id = value;
        }

        [JsonProperty("inst_type")]
        public string InstrumentType {
            get => instrumentType;
            set => instrumentType = value;
        }

        [JsonProperty("display_name")]
        public string DisplayName {
            get => displayName;
            set => displayName = value;
        }

        [JsonProperty("base_ccy")]
        public string BaseCurrency {
            get => baseCurrency;
            set => baseCurrency = value;
        }

        [JsonProperty("quote_ccy")]
        public string QuoteCurrency {
            get => quoteCurrency;
            set => quoteCurrency = value;
        }

        /// <summary>
        /// Turns the stable-coin quote name into USD, e.g. USD_Stable_Coin becomes USD, while other
        /// quote currencies pass through as they are.
        /// </summary>
        [JsonIgnore]
        public string FormattedQuoteCurrencyName => FormatCurrencyName(QuoteCurrency);

        [JsonProperty("quote_decimals")]
        public int QuoteDecimals {
            get => quoteDecimals;
            set => quoteDecimals = value;
        }

        [JsonProperty("quantity_decimals")]
        public int QuantityDecimals {
            get => quantityDecimals;
            set => quantityDecimals = value;
        }

        [JsonProperty("price_tick_size")]
        public double? PriceTickSize {
            get => priceTickSize;
            set => priceTickSize = value;
        }

        [JsonProperty("qty_tick_size")]
        public double? QuantityTickSize {
            get => quantityTickSize;
            set => quantityTickSize = value;
        }

        [JsonProperty("max_leverage")]
        public double? MaxLeverage {
            get => maxLeverage;
            set => maxLeverage = value;
        }

        [JsonProperty("tradable")]
        public bool IsTradable {
            get => isTradable;
            set => isTradable = value;
        }

        /// <summary>
        /// Internal yet deserialized because of JsonProperty; null for instruments without an
        /// expiry, which ExpirationDate reports as DateTime.MinValue.
        /// </summary>
        [JsonProperty("expiry_timestamp_ms")]
        internal long? ExpiryTimestamp { get; set; }

        [JsonIgnore]
        public bool IsPerpetual => InstrumentType == PerpetualSymbolType;

        [JsonIgnore]
        public bool IsFuture => InstrumentType == FutureSymbolType;

        [JsonIgnore]
        public bool IsIndex => InstrumentType == IndexSymbolType;

        [JsonIgnore]
        public bool IsValidSymbol => IsIndex || IsPerpetual || IsFuture;

        /// <summary>
        /// Has no JsonProperty attribute and is internal, so Newtonsoft skips it; it stays null
        /// until other code assigns a funding sample.
        /// </summary>
        internal Common.CryptoComSymbolFundingRate Funding {
            get => funding;
            set => funding = value;
        }

        [JsonIgnore]
        internal DateTime ExpirationDate {
            get {
                if (!ExpiryTimestamp.HasValue) {
                    return default(DateTime);
                }
                return DateTimeOffset.FromUnixTimeMilliseconds(ExpiryTimestamp.Value).UtcDateTime;
            }
        }

        /// <summary>
        /// Ignored by JSON and separate from MaxLeverage; it starts at 0 and changes only when code
        /// assigns it.
        /// </summary>
        [JsonIgnore]
        public double Leverage {
            get => leverage;
            set => leverage = value;
        }
        #endregion
        #region Fields
        private string id;
        private string instrumentType;
        private string displayName;
        private string baseCurrency;
        private string quoteCurrency;
        private int quoteDecimals;
        private int quantityDecimals;
        private double? priceTickSize;
        private double? quantityTickSize;
        private double? maxLeverage;
        private bool isTradable;
        private Common.CryptoComSymbolFundingRate funding;
        private double leverage;
        #endregion
    }
}
