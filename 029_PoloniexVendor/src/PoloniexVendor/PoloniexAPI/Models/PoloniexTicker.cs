/*
 * Describes one Poloniex market. It holds identifying values (the exchange and platform symbols,
 * currency names and PoloniexCurrency references) next to market figures that Json.NET binds from
 * the keys named in each JsonProperty attribute. Every member is a plain backing field behind a
 * get/set property, so the class does no validation and keeps no invariant between related fields.
 * ToString puts the symbol and the main price and volume figures on one line.
 */
namespace PoloniexVendor.PoloniexAPI.Models
{
    using Newtonsoft.Json;

    public class PoloniexTicker
    {
        /// <summary>
        /// Name of the poloniex symbol
        /// </summary>
        string poloniexSymbol;
        /// <summary>
        /// No JsonProperty attribute here or on the other descriptive properties down to
        /// AllowMarginTrading, so Json.NET binds them only to a JSON key matching the property
        /// name; otherwise they keep their default until code assigns them.
        /// </summary>
        public string PoloniexSymbol
        {
            get
            {
                return poloniexSymbol;
            }
            set
            {
                poloniexSymbol = value;
            }
        }

        string platformSymbol;
        public string PlatformSymbol
        {
            get
            {
                return platformSymbol;
            }
            set
            {
                platformSymbol = value;
            }
        }

        string baseCurrencyName;
        public string BaseCurrencyName
        {
            get
            {
                return baseCurrencyName;
            }
            set
            {
                baseCurrencyName = value;
            }
        }

        string quotingCurrencyName;
        public string QuotingCurrencyName
        {
            get
            {
                return quotingCurrencyName;
            }
            set
            {
                quotingCurrencyName = value;
            }
        }

        /// <summary>
        /// Stored independently of BaseCurrencyName; nothing here checks that the object and the
        /// name refer to the same currency, and the same holds for the quoting pair below.
        /// </summary>
        PoloniexCurrency baseCurrency;
        public PoloniexCurrency BaseCurrency
        {
            get
            {
                return baseCurrency;
            }
            set
            {
                baseCurrency = value;
            }
        }

        PoloniexCurrency quotingCurrency;
        public PoloniexCurrency QuotingCurrency
        {
            get
            {
                return quotingCurrency;
            }
            set
            {
                quotingCurrency = value;
            }
        }

        string description;
        public string Description
        {
            get
            {
                return description;
            }
            set
            {
                description = value;
            }
        }

        bool allowMarginTrading;
        public bool AllowMarginTrading
        {
            get
            {
                return allowMarginTrading;
            }
            set
            {
                allowMarginTrading = value;
            }
        }

        int id;
        [JsonProperty(PropertyName = "id")]
        public int Id
        {
            get
            {
                return id;
            }
            set
            {
                id = value;
            }
        }

        double last;

        /// <summary>
        /// Json.NET reads a JSON number here and, by its default conversion, also a numeric string;
        /// a missing key leaves 0.
        /// </summary>
        [JsonProperty(PropertyName = "last")]
        public double Last
        {
            get
            {
                return last;
            }
            set
            {
                last = value;
            }
        }

        double lowestAsk;

        [JsonProperty(PropertyName = "lowestAsk")]
        public double LowestAsk
        {
            get
            {
                return lowestAsk;
            }
            set
            {
                lowestAsk = value;
            }
        }

        double highestBid;

        [JsonProperty(PropertyName = "highestBid")]
        public double HighestBid
        {
            get
            {
                return highestBid;
            }
            set
            {
                highestBid = value;
            }
        }

        double percentChange;

        /// <summary>
        /// Kept exactly as received; no scaling to or from a fraction is applied.
        /// </summary>
        [JsonProperty(PropertyName = "percentChange")]
        public double PercentChange
        {
            get
            {
                return percentChange;
            }
            set
            {
                percentChange = value;
            }
        }

        double baseVolume;

        [JsonProperty(PropertyName = "baseVolume")]
        public double BaseVolume
        {
            get
            {
                return baseVolume;
            }
            set
            {
                baseVolume = value;
            }
        }

        double quoteVolume;

        [JsonProperty(PropertyName = "quoteVolume")]
        public double QuoteVolume
        {
            get
            {
                return quoteVolume;
            }
            set
            {
                quoteVolume = value;
            }
        }

        bool isFrozen;

        /// <summary>
        /// The only property read through PoloniexBoolConverter rather than Json.NET's built-in
        /// bool handling; AllowMarginTrading above has no converter.
        /// </summary>
        [JsonProperty(PropertyName = "isFrozen")]
        [JsonConverter(typeof(PoloniexBoolConverter))]
        public bool IsFrozen
        {
            get
            {
                return isFrozen;
            }
            set
            {
                isFrozen = value;
            }
        }

        double high24hr;

        [JsonProperty(PropertyName = "high24hr")]
        public double High24hr
        {
            get
            {
                return high24hr;
            }
            set
            {
                high24hr = value;
            }
        }

        double low24hr;

        [JsonProperty(PropertyName = "low24hr")]
        public double Low24hr
        {
            get
            {
                return low24hr;
            }
            set
            {
                low24hr = value;
            }
        }

        /// <summary>
        /// Interpolation formats the doubles with the current culture, so decimal separators vary
        /// by locale. For example, symbol BTC_ETH with Last 0.05, HighestBid 0.0499, LowestAsk
        /// 0.0501, BaseVolume 12 and QuoteVolume 240 gives "BTC_ETH // L 0.05 // HB : 0.0499 // LA
        /// : 0.0501 // BV : 12 // QV : 240". A null symbol prints as an empty slot.
        /// </summary>
        public override string ToString()
        {
            return $"{PoloniexSymbol} // L {Last} // HB : {HighestBid} // LA : {LowestAsk} // BV : {BaseVolume} // QV : {QuoteVolume}";
        }
    }
}
