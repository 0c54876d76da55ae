/*
 * Detailed product description that Newtonsoft fills from snake_case keys: identity and display
 * name, trading status as free text, the base and quote currency codes, and size and price limits
 * stored as doubles. None of the properties check their values, so a minimum above the maximum or
 * a zero increment passes through exactly as read.
 */
using CoinbaseProVendor.API;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using Newtonsoft.Json.Linq;

namespace CoinbaseProVendor.Models
{
    class CoinbaseProductDetails
    {
        [JsonProperty("id")]
        public string Id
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
        private string id;

        [JsonProperty("display_name")]
        public string DisplayName
        {
            get
            {
                return displayName;
            }
            set
            {
                displayName = value;
            }
        }
        private string displayName;

        [JsonProperty("status")] 
        public string Status
        {
            get
            {
                return status;
            }
            set
            {
                status = value;
            }
        }
        private string status;

        [JsonProperty("base_currency")]
        public string BaseCurrency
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
        private string baseCurrency;

        [JsonProperty("quote_currency")]
        public string QuoteCurrency
        {
            get
            {
                return quoteCurrency;
            }
            set
            {
                quoteCurrency = value;
            }
        }
        private string quoteCurrency;

        /// <summary>
        /// Together with BaseMaxSize this bounds a size in base currency units. Nothing here
        /// enforces BaseMinSize &lt;= BaseMaxSize, so any check must happen where the values are
        /// used.
        /// </summary>
        [JsonProperty("base_min_size")]
        public double BaseMinSize
        {
            get
            {
                return baseMinSize;
            }
            set
            {
                baseMinSize = value;
            }
        }
        private double baseMinSize;

        [JsonProperty("base_max_size")]
        public double BaseMaxSize
        {
            get
            {
                return baseMaxSize;
            }
            set
            {
                baseMaxSize = value;
            }
        }
        private double baseMaxSize;

        /// <summary>
        /// Stored as a double, so a step such as 0.01 is only approximated in binary. Arithmetic on
        /// such steps drifts: 0.1 + 0.2 does not compare equal to 0.3. Checking a price against
        /// this increment therefore needs a tolerance rather than exact equality.
        /// </summary>
        [JsonProperty("quote_increment")] 
        public double QuoteIncrement
        {
            get
            {
                return quoteIncrement;
            }
            set
            {
                quoteIncrement = value;
            }
        }
        private double quoteIncrement;

        /// <summary>
        /// The same double rounding concern as QuoteIncrement applies to sizes stepped by this
        /// value.
        /// </summary>
        [JsonProperty("base_increment")] 
        public double BaseIncrement
        {
            get
            {
                return baseIncrement;
            }
            set
            {
                baseIncrement = value;
            }
        }
        private double baseIncrement;
    }
}
