/*
 * Pairs a screener datapoint name with its expression text under the JSON keys name and expr.
 */
using Newtonsoft.Json;

namespace DxFeedVendor.API.REST.Screener
{
    internal class DxFeedScreenerDatapoint
    {
        [JsonProperty("name")]
        public string Name { get; set; }

        [JsonProperty("expr")]
        public string Expr { get; set; }

        public DxFeedScreenerDatapoint()
        {
        }
    }
}
