/*
 * Connect reply: the id and error come from the base class, and the details come from "connect".
 */
using System.Text.Json.Serialization;

namespace QuaroTro.API.Infrastructure;

internal class ConnectResponse : WsResponseBase
{
    [JsonPropertyName("connect")]
    public ConnectResult Connect { get; set; }
}
