/*
 * Adds the result member to the JSON-RPC envelope, deserialized as type M.
 */
using Newtonsoft.Json;

namespace DeribitVendor
{
    // https://docs.deribit.com/#json-rpc
    internal partial class JsonRpcResult<M> : JsonRpcMessage
    {
        #region Properties

        [JsonProperty("result")]
        public M Result { get; set; }

        #endregion
    }
}
