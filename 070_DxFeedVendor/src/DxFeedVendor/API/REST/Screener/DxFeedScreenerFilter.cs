/*
 * Screener filter entry: an integer datapoint value and a list of alternatives, serialized under
 * the keys datapoint and alternatives.
 */
using System.Collections.Generic;
using Newtonsoft.Json;

namespace DxFeedVendor.API.REST.Screener
{
    internal class DxFeedScreenerFilter
    {
        [JsonProperty("datapoint")]
        public int Datapoint { get; set; }

        [JsonProperty("alternatives")]
        public IList<DxFeedScreenerFilterAlternative> Alternatives { get; set; }

        public DxFeedScreenerFilter()
        {
        }
    }
}
