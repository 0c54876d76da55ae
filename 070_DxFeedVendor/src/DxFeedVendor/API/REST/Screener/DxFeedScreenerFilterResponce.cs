/*
 * Screener query reply: the output names and one entry per returned symbol, each with outputs as
 * strings.
 */
using Newtonsoft.Json;

namespace DxFeedVendor.API.REST.Screener
{
    internal class DxFeedScreenerFilterResponce
    {
        [JsonProperty("outputNames")]
        public string[] OutputNames { get; set; }
        [JsonProperty("entries")]
        public DxFeedScreenerFilterResponceItem[] Entries { get; set; }

        public DxFeedScreenerFilterResponce()
        {
        }
    }
}
