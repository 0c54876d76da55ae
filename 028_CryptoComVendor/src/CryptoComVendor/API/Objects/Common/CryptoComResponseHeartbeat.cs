/*
 * Carries the id and method of a heartbeat message read from JSON; nothing is validated, and a
 * missing id stays 0 while a missing method stays null.
 */
using Newtonsoft.Json;

namespace CryptoComVendor.API.Objects.Common {

    internal class CryptoComResponseHeartbeat {
        #region Properties
        [JsonProperty("id")]
        public long Id {
            get => id;
            set => id = value;
        }

        [JsonProperty("method")]
        public string Method {
            get => method;
            set => method = value;
        }
        #endregion
        #region Fields
        private long id;
        private string method;
        #endregion
    }
}
