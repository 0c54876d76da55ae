/*
 * Payload naming one channel, written as "channel" next to the "name" field inherited from
 * NamedPayload.
 */
using System.Text.Json.Serialization;
using QuaroTro.API.Infrastructure;

namespace QuaroTro.API.Messages;

internal class ChannelPayload : NamedPayload
{
    private string channel_Field;

    [JsonPropertyName("channel")]
    public string Channel
    {
        get
        {
            return channel_Field;
        }
        set
        {
            channel_Field = value;
        }
    }
}
