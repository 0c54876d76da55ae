/*
 * Adds the creationTime stamp carried by private trading pushes.
 */
using System.Text.Json.Serialization;

namespace BybitV5API.API.Responses
{
    class BybitWebSocketTradingDataResponse<TData> : BybitWebSocketDataResponse<TData>
    {
        [JsonPropertyName("creationTime")]
        public long? Timestamp { get; set; }
    }
}
