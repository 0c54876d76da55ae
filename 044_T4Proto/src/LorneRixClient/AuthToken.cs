/*
 * Holds an authentication token and its expiry as read from JSON, mapping the "token" and
 * "expires" keys onto the two properties through Newtonsoft.Json attributes.
 */
using Newtonsoft.Json;

namespace LorneRixClient;

internal class AuthToken
{
    private string token;

    private long expiresTime;

    [JsonProperty("token")]
    public string Token
    {
        get
        {
            return token;
        }
        set
        {
            token = value;
        }
    }

    [JsonProperty("expires")]
    public long ExpiresTime
    {
        get
        {
            return expiresTime;
        }
        set
        {
            expiresTime = value;
        }
    }
}
