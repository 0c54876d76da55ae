/*
 * Request body for closing a position, giving the account, the contract and the size to close,
 * sent under the JSON keys shown.
 */
using System.Reflection;

using Newtonsoft.Json;

namespace ProjectXVendor.API.REST.Requests
{
    [Obfuscation(Exclude = true)]
    class ProjectXClosePositionRequest
    {
        [JsonProperty("accountId")]
        public int AccountId
        {
            get;
            set;
        }

        [JsonProperty("contractId")]
        public string ContractId
        {
            get;
            set;
        }

        [JsonProperty("size")]
        public int Size
        {
            get;
            set;
        }
    }
}
