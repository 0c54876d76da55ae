/*
 * Request body for cancelling one order, identified by account id and order id, sent under the
 * JSON keys shown.
 */
using System.Reflection;

using Newtonsoft.Json;

namespace ProjectXVendor.API.REST.Requests
{
    [Obfuscation(Exclude = true)]
    class ProjectXCancelOrderRequest
    {
        [JsonProperty("accountId")]
        public int AccountId
        {
            get;
            set;
        }

        [JsonProperty("orderId")]
        public long OrderId
        {
            get;
            set;
        }
    }
}
