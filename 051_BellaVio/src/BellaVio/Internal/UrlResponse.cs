using Newtonsoft.Json;
using 낭;

namespace BellaVio.Internal {
    /// <summary>
    /// Carries a single URL value.
    /// </summary>
    internal class UrlResponse : 낭냿 {

        [JsonProperty("URL")]
        public string URL { get; set; }
    }
}
