/*
 * Request body for placing a new order: account, contract, order type, side and size, with
 * optional limit, stop and trail prices, a custom tag and a linked order id.
 */
using System.Reflection;
using Newtonsoft.Json;

namespace ProjectXVendor.API.REST.Requests
{
    [Obfuscation(Exclude = true)]
    class ProjectXPlaceOrderRequest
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

        [JsonProperty("type")]
        public ProjectXOrderType OrderType
        {
            get;
            set;
        }

        /// <summary>
        /// Side is a raw integer code that is passed through unchanged.
        /// </summary>
        [JsonProperty("side")]
        public int Side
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

        /// <summary>
        /// Prices that are not set stay null and are sent as JSON null unless the serializer
        /// settings omit nulls.
        /// </summary>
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

        /// <summary>
        /// CustomTag is optional text, and null leaves it unset in the same way as the nullable
        /// fields.
        /// </summary>
        [JsonProperty("customTag")]
        public string CustomTag
        {
            get;
            set;
        }

        /// <summary>
        /// This is an int? and stays null when no linked order is given.
        /// </summary>
        [JsonProperty("linkedOrderId")]
        public int? LinkedOrderId
        {
            get;
            set;
        }
    }
}
