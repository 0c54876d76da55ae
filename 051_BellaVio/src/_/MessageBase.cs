/*
 * Base for messages in both directions, carrying the MESSAGE text and a numeric MID.
 */
#nullable enable
using Newtonsoft.Json;

namespace 낭;

internal abstract class MessageBase
{
    [JsonProperty("MESSAGE")]
    public string Message { get; set; }

    [JsonProperty("MID")]
    public long MId { get; set; }
}
