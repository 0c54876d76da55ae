/*
 * One filter alternative: a predicate name with its string arguments, plus a flag serialized as
 * "not" that the IsNot property holds.
 */
using Newtonsoft.Json;
using System.Collections.Generic;

namespace DxFeedVendor.API.REST.Screener
{
    internal class DxFeedScreenerFilterAlternative
    {
        [JsonProperty("not")]
        public bool IsNot { get; set; }

        [JsonProperty("predicate")]
        public string Predicate { get; set; }
        [JsonProperty("args")]
        public IList<string> Args { get; set; }

        public DxFeedScreenerFilterAlternative()
        {
        }
    }
}
