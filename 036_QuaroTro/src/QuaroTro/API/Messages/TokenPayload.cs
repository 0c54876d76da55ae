/*
 * Payload that carries the token Authorize sends as "token", alongside the inherited "name" field.
 */
using System.Text.Json.Serialization;
using QuaroTro.API.Infrastructure;

namespace QuaroTro.API.Messages;

internal class TokenPayload : NamedPayload
{
    private string token_Field;

    [JsonPropertyName("token")]
    public string Token
    {
        get
        {
            return token_Field;
        }
        set
        {
            token_Field = value;
        }
    }
}
