/*
 * Authentication request that adds the API key and a signature string, serialized as api_key and
 * sig, to what CryptoComRequest already carries; the signature is set by the caller, not computed
 * here.
 */
using Newtonsoft.Json;

namespace CryptoComVendor.API.Objects {

    internal class CryptoComRequestAuthenticate : CryptoComRequest {
        #region Properties
        [JsonProperty("api_key")]
        public string ApiKey {
            get => apiKey;
            set => apiKey = value;
        }

        [JsonProperty("sig")]
        public string Sig {
            get => sig;
            set => sig = value;
        }
        #endregion
        #region Fields
        private string apiKey;
        private string sig;
        #endregion
    }
}
