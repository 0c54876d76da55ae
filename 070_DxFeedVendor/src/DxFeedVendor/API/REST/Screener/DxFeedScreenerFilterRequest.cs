/*
 * Request body for a screener query, listing the instrument category, selectors, data points,
 * filters, sorters and options. The selectors are typed by the abstract base, and each entry
 * serializes its select text and values. The sorters are untyped objects passed through as they
 * are.
 */
using Newtonsoft.Json;
using System.Collections.Generic;

namespace DxFeedVendor.API.REST.Screener
{
    internal class DxFeedScreenerFilterRequest
    {
        [JsonProperty("instrumentCategory")]
        public string InstrumentCategory { get; set; }

        [JsonProperty("selectors")]
        public IList<DxFeedScreenerSelector> Selectors { get; set; }

        [JsonProperty("datapoints")]
        public IList<DxFeedScreenerDatapoint> DataPoints { get; set; }

        [JsonProperty("filters")]
        public IList<DxFeedScreenerFilter> Filters { get; set; }

        [JsonProperty("sorters")]
        public IList<object> Sorters { get; set; }
        [JsonProperty("options")]
        public DxFeedScreenerOption Options { get; set; }

        public DxFeedScreenerFilterRequest()
        {
        }
    }
}
