/*
 * Holds one page of a JSON list response: its count field and its data array.
 */
using Newtonsoft.Json;

namespace DeribitVendor
{
    internal class DataListResult<T>
    {
        #region Properties

        [JsonProperty("count")]
        public int Count { get; set; }

        [JsonProperty("data")]
        public T[] Data { get; set; }

        #endregion
    }
}
