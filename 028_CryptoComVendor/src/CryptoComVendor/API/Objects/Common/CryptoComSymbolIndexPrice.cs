/*
 * Holds one index-price sample from JSON, mapping v to Price and the Unix-millisecond time t to a
 * UTC DateTime.
 */
using Newtonsoft.Json;

namespace CryptoComVendor.API.Objects.Common {

    internal class CryptoComSymbolIndexPrice {
        #region Properties
        [JsonProperty("v")]
        public double Price {
            get => price;
            set => price = value;
        }

        [JsonProperty("t")]
        internal long? Timestamp { get; set; }

        [JsonIgnore]
        public DateTime Time {
            // An absent t yields DateTime.MinValue; a present one outside the range DateTimeOffset
            // accepts makes FromUnixTimeMilliseconds throw.
            get {
                if (!Timestamp.HasValue) {
                    return default(DateTime);
                }
                return DateTimeOffset.FromUnixTimeMilliseconds(Timestamp.Value).UtcDateTime;
            }
        }
        #endregion
        #region Fields
        private double price;
        #endregion
    }
}
