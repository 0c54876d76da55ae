/*
 * Base class for requests whose JSON is a prepared payload. ToJson serializes the Payload that a
 * subclass constructor fills, not the request's own fields; if Payload stays null, the result is
 * the text null.
 */
namespace HyperliquidVendor.WS.Requests;

using Newtonsoft.Json;

internal abstract class HyperliquidWS_ActionRequest : HyperliquidWS_BaseRequest
{
    #region Properties

    protected object Payload;

    #endregion

    #region Methods

    public override string ToJson()
    {
        return JsonConvert.SerializeObject(Payload);
    }

    #endregion
}
