/*
 * Details returned after connecting: client, version, expiry flag, ttl and ping values.
 */
using System.Text.Json.Serialization;

namespace QuaroTro.API.Infrastructure;

internal class ConnectResult
{
    [JsonPropertyName("client")]
    public string Client { get; set; }

    [JsonPropertyName("version")]
    public string Version { get; set; }

    [JsonPropertyName("expires")]
    public bool Expires { get; set; }

    [JsonPropertyName("ttl")]
    public long TTL { get; set; }

    [JsonPropertyName("ping")]
    public int Ping { get; set; }

    /// <summary>
    /// The JSON "pong" field maps to AllowPong, not to a property named Pong.
    /// </summary>
    [JsonPropertyName("pong")]
    public bool AllowPong { get; set; }
}
