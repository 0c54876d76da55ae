/*
 * Reads the order ID that the exchange returns in the JSON "id" field into Id.
 */
using GateIOVendor.API.REST.Models;
using Newtonsoft.Json;

namespace GateIOVendor.API.REST.Models
{
    class GateIOOrderIdResponse
    {
        /// <summary>
        /// ID of that order
        /// </summary>
        private string _id;

        [JsonProperty("id")]
        public string Id { get => _id; set => _id = value; }
    }
}
