/*
 * Base for WebSocket pushes, holding the topic name and its typed data payload.
 */
using System.Text.Json.Serialization;

namespace BybitV5API.API.Responses
{
    class BybitWebSocketDataResponse<TData>
    {
        [JsonPropertyName("topic")]
        public string Topic { get; set; }

        [JsonPropertyName("data")]
        public TData Data { get; set; }
    }
}
