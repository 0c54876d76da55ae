/*
 * Carries the orderId that Bybit returns for a placed order.
 */
using System.Text.Json.Serialization;

namespace BybitV5API.API.Responses
{
    public class BybitPlaceOrderResponse
    {
        [JsonPropertyName("orderId")]
        public string OrderId { get; set; }
    }
}
