/*
 * Screener query options: the snapshot size as an integer and the allAsOutputs flag.
 */
using Newtonsoft.Json;

namespace DxFeedVendor.API.REST.Screener
{
    internal class DxFeedScreenerOption
    {
        [JsonProperty("snapshotSize")]
        public int SnapshotSize { get; set; }
        [JsonProperty("allAsOutputs")]
        public bool AllAsOutputs { get; set; }

        public DxFeedScreenerOption()
        {
        }
    }
}
