/*
 * Adds the typed "data" payload to a WebSocket operation reply.
 */
using System.Text.Json.Serialization;

namespace BybitV5API.API.Responses
{
    public class BybitWebSocketResponse<TData> : BybitWebSocketResponse
    {
        [JsonPropertyName("data")]
        public TData Data { get; set; }
    }
}
