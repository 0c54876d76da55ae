/*
 * Adds api_key and sig fields to the serialized id, method, nonce and params.
 */
namespace 냶
{
    using Newtonsoft.Json;

    class SignedRequest : ParamsRequest
    {
        [JsonProperty("api_key")]
        public string ApiKey { get; set; }

        [JsonProperty("sig")]
        public string Sig { get; set; }
    }
}
