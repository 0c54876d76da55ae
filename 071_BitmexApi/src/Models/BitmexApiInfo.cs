/*
 * Holds the name, version and timestamp that GetApiInfo reads; Json.NET fills the private setters.
 */
using Newtonsoft.Json;

namespace Bitmex.Api.Models
{
    public class BitmexApiInfo
    {
        [JsonProperty("name")]
        public string Name { get; private set; }

        [JsonProperty("version")]
        public string Version { get; private set; }

        [JsonProperty("timestamp")]
        public long Timestamp { get; private set; }
    }
}
