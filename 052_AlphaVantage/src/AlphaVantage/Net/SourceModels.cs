/*
 * Base reply holding the API's Note and Error Message fields, which the streaming request path
 * turns into exceptions; typed replies extend it.
 */
using System.Text.Json.Serialization;

namespace AlphaVantage.Net
{
    internal class AlphaVantageAPIResponse
    {
        [JsonPropertyName("Note")]
        public string NoteMessagge { get; set; }
        [JsonPropertyName("Error Message")]
        public string ErrorMessage { get; set; }
    }

    internal sealed class AlphaVantageIntradayResponse : AlphaVantageAPIResponse
    {
        [JsonPropertyName("bestMatches")]
        public MetaData[] BestMatches { get; set; }
    }
}
