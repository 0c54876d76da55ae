/*
 * Holds one candle read from single-letter JSON keys, with the open time kept as raw Unix
 * milliseconds and converted to UTC when read.
 */
using Newtonsoft.Json;

namespace CryptoComVendor.API.Objects.Common {

    internal class CryptoComResponseCandlestick {
        #region Properties
        /// <summary>
        /// A public field rather than a property; Newtonsoft still fills it because of the
        /// JsonProperty attribute, and it stays null when the key is absent.
        /// </summary>
        [JsonProperty("t")]
        public long? Timestamp;

        [JsonIgnore]
        public DateTime TimeUtc {
            // Returns DateTime.MinValue when no timestamp came in, so callers see that value
            // instead of an exception.
            get {
                if (!Timestamp.HasValue) {
                    return default(DateTime);
                }
                return DateTimeOffset.FromUnixTimeMilliseconds(Timestamp.Value).UtcDateTime;
            }
        }

        [JsonProperty("o")]
        public double Open {
            get => open;
            set => open = value;
        }

        [JsonProperty("h")]
        public double High {
            get => high;
            set => high = value;
        }

        [JsonProperty("l")]
        public double Low {
            get => low;
            set => low = value;
        }

        [JsonProperty("c")]
        public double Close {
            get => close;
            set => close = value;
        }

        [JsonProperty("v")]
        public double Volume {
            get => volume;
            set => volume = value;
        }
        #endregion
        #region Fields
        private double open;
        private double high;
        private double low;
        private double close;
        private double volume;
        #endregion
    }
}
