/*
 * One screener result row: a symbol and its output values as strings, under the keys symbol and
 * outputs.
 */
using Newtonsoft.Json;

namespace DxFeedVendor.API.REST.Screener
{
    internal class DxFeedScreenerFilterResponceItem
    {
        [JsonProperty("symbol")]
        public string Symbol { get; set; }
        [JsonProperty("outputs")]
        public string[] Outputs { get; set; }

        public DxFeedScreenerFilterResponceItem()
        {
        }
    }
}
