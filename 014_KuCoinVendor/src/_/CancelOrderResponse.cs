/*
 * Carries the ids listed under cancelledOrderIds in a cancel reply, plus the error state inherited
 * from ResponseBase.
 */
using Newtonsoft.Json;

namespace 납;

internal class CancelOrderResponse : ResponseBase
{
    private string[] orderIds;

    [JsonProperty("cancelledOrderIds")]
    public string[] OrderIds
    {
        get
        {
            return orderIds;
        }
        set
        {
            orderIds = value;
        }
    }
}
