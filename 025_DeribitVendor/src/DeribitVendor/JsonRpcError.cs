/*
 * Carries the error object of a JSON-RPC response: its numeric code, its message text and an
 * untyped data payload.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace DeribitVendor
{
    // https://docs.deribit.com/#json-rpc
    internal class JsonRpcError
    {
        #region Properties

        [JsonProperty("message")]
        public string Message { get; set; }

        [JsonProperty("data")]
        public object Data { get; set; }

        [JsonProperty("code")]
        public int Code { get; set; }


        #endregion
    }
}
