using Newtonsoft.Json;

namespace CryptoComVendor.API.Requests
{
    /// <summary>
    /// Order id and client order id of a request
    /// </summary>
    internal class CryptoComOrderIdParameters
    {
        [JsonProperty("order_id")]
        public long OrderId { get; private set; }

        /// <summary>
        /// The client order id is optional and can be set after construction; the order id is fixed
        /// by the constructor.
        /// </summary>
        [JsonProperty("client_oid")]
        public string ClientOrderId { get; set; }

        public CryptoComOrderIdParameters(long orderId)
        {
            OrderId = orderId;
        }
    }
}
