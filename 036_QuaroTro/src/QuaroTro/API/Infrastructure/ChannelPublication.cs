/*
 * Maps a channel name and its "pub" wrapper, whose "data" holds the typed payload.
 */
using System.Text.Json.Serialization;

namespace QuaroTro.API.Infrastructure;

internal class ChannelPublication<TData>
{
    [JsonPropertyName("channel")]
    public string Channel { get; set; }

    [JsonPropertyName("pub")]
    public PublicationData<TData> Pub { get; set; }
}
