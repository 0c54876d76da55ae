/*
 * Describes a screener instrument category: its name and the type names listed for it.
 */
using Newtonsoft.Json;

namespace DxFeedVendor.API.REST.Screener
{
    internal class DxFeedScreenerInstrumentCategories
    {
        [JsonProperty("name")]
        public string Name { get; set; }
        [JsonProperty("types")]
        public string[] Types { get; set; }

        public DxFeedScreenerInstrumentCategories()
        {
        }
    }
}
