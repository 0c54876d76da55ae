/*
 * Carries the order id returned for a placed order, plus the inherited error state.
 */
using Newtonsoft.Json;

namespace 납;

internal class PlaceOrderResponse : ResponseBase
{
    private string orderId;

    [JsonProperty("orderId")]
    public string OrderId
    {
        get
        {
            return orderId;
        }
        set
        {
            orderId = value;
        }
    }
}
