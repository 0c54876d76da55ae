/*
 * Adds the market push type and ts; IsSnapshot is true only for the exact text "snapshot", so
 * "delta" or null give false.
 */
using System.Text.Json.Serialization;

namespace BybitV5API.API.Responses
{
    class BybitWebSocketMarketDataResponse<TData> : BybitWebSocketDataResponse<TData>
    {
        const string SHANPSHOT = "snapshot";

        [JsonPropertyName("type")]
        public string Type { get; set; }
        public bool IsSnapshot => Type == SHANPSHOT;

        [JsonPropertyName("ts")]
        public long? Timestamp { get; set; }
    }
}
