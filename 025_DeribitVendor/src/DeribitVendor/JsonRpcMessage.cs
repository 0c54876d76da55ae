/*
 * Maps the envelope fields that JSON-RPC messages share: the protocol version string, the long
 * request id, the error object, the testnet flag and the usIn, usOut and usDiff numbers.
 * JsonRpcResult adds the typed result on top of these fields.
 */
using Newtonsoft.Json;

namespace DeribitVendor
{
    // https://docs.deribit.com/#json-rpc
    internal partial class JsonRpcMessage
    {
        #region Fields

        private string _jsonRpc;
        private long _id;
        private JsonRpcError _error;
        private bool _testNet;
        private long _usIn;
        private long _usOut;
        private long _usDiff;

        #endregion

        #region Properties

        [JsonProperty("jsonrpc")]
        public string JsonRpc
        {
            get => _jsonRpc;
            set => _jsonRpc = value;
        }

        /// <summary>
        /// Id is a long, the same type that ResponseWaiter takes as its message id.
        /// </summary>
        [JsonProperty("id")]
        public long Id
        {
            get => _id;
            set => _id = value;
        }

        /// <summary>
        /// Newtonsoft.Json leaves this null when the JSON has no error member, so a null check
        /// tells an error reply from a normal one.
        /// </summary>
        [JsonProperty("error")]
        public JsonRpcError Error
        {
            get => _error;
            set => _error = value;
        }

        [JsonProperty("testnet")]
        public bool TestNet
        {
            get => _testNet;
            set => _testNet = value;
        }

        /// <summary>
        /// These three property names keep the JSON spelling instead of PascalCase.
        /// </summary>
        [JsonProperty("usIn")]
        public long usIn
        {
            get => _usIn;
            set => _usIn = value;
        }

        [JsonProperty("usOut")]
        public long usOut
        {
            get => _usOut;
            set => _usOut = value;
        }

        [JsonProperty("usDiff")]
        public long usDiff
        {
            get => _usDiff;
            set => _usDiff = value;
        }

        #endregion
    }
}
