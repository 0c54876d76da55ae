/*
 * Request body for changing an existing order, identified by account id and order id. Size and the
 * three prices are nullable, so a request can carry only the values being changed. Unset values go
 * out as JSON null unless the serializer drops nulls.
 */
using System.Reflection;

using Newtonsoft.Json;

namespace ProjectXVendor.API.REST.Requests
{
    [Obfuscation(Exclude = true)]
    class ProjectXModifyOrderRequest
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

        [JsonProperty("size")]
        public int? Size
        {
            get;
            set;
        }

        [JsonProperty("limitPrice")]
        public double? LimitPrice
        {
            get;
            set;
        }

        [JsonProperty("stopPrice")]
        public double? StopPrice
        {
            get;
            set;
        }

        [JsonProperty("trailPrice")]
        public double? TrailPrice
        {
            get;
            set;
        }
    }
}
