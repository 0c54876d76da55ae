/*
 * Abstract selector for screener requests; subclasses fix the select kind through the protected
 * setter, and callers set the values.
 */
using Newtonsoft.Json;

namespace DxFeedVendor.API.REST.Screener
{
    internal abstract class DxFeedScreenerSelector
    {
        [JsonProperty("select")]
        public string Select { get; protected set; }

        [JsonProperty("values")]
        public string[] Values { get; set; }

        protected DxFeedScreenerSelector()
        {
        }
    }
}
