/*
 * Reads a message type and text from JSON; IsSucess holds only when Type equals a.x.냌().
 */
using System.Text.Json.Serialization;
namespace 냶;

internal class DeltaWebSocketResponse
{
    [JsonPropertyName("type")]
    public string Type { get; set; }
    [JsonPropertyName("message")]
    public string Message { get; set; }
    public bool IsSucess =>
        Type == a.x.냌();
}
