/*
 * Request that subscribes to or unsubscribes from a channel, carrying the id from WsRequest.
 */
using System.Text.Json.Serialization;
using QuaroTro.API.Infrastructure;

namespace QuaroTro.API.Messages;

internal class SubscriptionRequest : WsRequest
{
    private ChannelPayload subscribe_Field;

    private ChannelPayload unsubscribe_Field;

    /// <summary>
    /// Null payloads are left out when writing, so a request with only Subscribe set serializes as
    /// an id plus a "subscribe" object, with no "unsubscribe" key.
    /// </summary>
    [JsonPropertyName("subscribe")]
    [JsonIgnore(Condition = JsonIgnoreCondition.WhenWritingNull)]
    public ChannelPayload Subscribe
    {
        get
        {
            return subscribe_Field;
        }
        set
        {
            subscribe_Field = value;
        }
    }

    [JsonPropertyName("unsubscribe")]
    [JsonIgnore(Condition = JsonIgnoreCondition.WhenWritingNull)]
    public ChannelPayload Unsubscribe
    {
        get
        {
            return unsubscribe_Field;
        }
        set
        {
            unsubscribe_Field = value;
        }
    }
}
