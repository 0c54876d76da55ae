/*
 * Supplies a shared currency-name normalizer for data objects and a generic wrapper that unpacks
 * the payload under the JSON key data into a typed value.
 */
using Newtonsoft.Json;

namespace CryptoComVendor.API.Objects.Common {

    internal abstract class CryptoComBaseData {
        #region Constants
        internal const string USD_STABLE_COIN = "USD_Stable_Coin";
        internal const string USD_SYMBOL = "USD";
        #endregion
        #region Methods
        /// <summary>
        /// Only the exact string USD_Stable_Coin is rewritten to USD; any other value, including
        /// null, passes through unchanged.
        /// </summary>
        protected string FormatCurrencyName(string currency) {
            if (currency == USD_STABLE_COIN) {
                return "USD";
            }
            return currency;
        }
        #endregion
    }

    internal class CryptoComResponseData<T> {
        #region Properties
        [JsonProperty("data")]
        public T Data {
            get => data;
            set => data = value;
        }
        #endregion
        #region Fields
        private T data;
        #endregion
    }
}
