/*
 * Keep-alive message, serialized and sent on each ping timer tick.
 */
using Newtonsoft.Json;

namespace KUCOIN.Files;

class PingRequest
{
    [JsonProperty("id")]
    public string Id => int.MaxValue.ToString();

    [JsonProperty("type")]
    public string Type => RestApi.MESSAGE_PING;
}
