/*
 * Wraps the single SEARCH_RESULTS object of a search message.
 */
using Newtonsoft.Json;
using 낭;

namespace BellaVio.Internal {
    internal class SearchResponse : ResponseMessage {

        [JsonProperty("SEARCH_RESULTS")]
        public SearchResult SearchResult { get; set; }
    }
}
