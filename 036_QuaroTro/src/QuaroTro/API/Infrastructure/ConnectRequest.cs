/*
 * Connection request carrying the id from its base class and a "connect" object whose token
 * payload also writes an inherited "name" field.
 */
using System.Text.Json.Serialization;
using QuaroTro.API.Messages;

namespace QuaroTro.API.Infrastructure;

internal class ConnectRequest : WsRequest
{
    private TokenPayload connect_Field;

    [JsonPropertyName("connect")]
    public TokenPayload Connect
    {
        get
        {
            return connect_Field;
        }
        set
        {
            connect_Field = value;
        }
    }
}
