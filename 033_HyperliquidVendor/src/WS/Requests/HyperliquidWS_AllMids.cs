/*
 * Builds a request object whose JSON holds the type string and, under req, the candle parameters
 * passed in; its base rate weight is 1.
 */
namespace HyperliquidVendor.WS.Requests;

using Newtonsoft.Json;

internal class HyperliquidWS_AllMids : HyperliquidWS_RequestObject
{
    #region Properties

    public override string Type => a.m.낒냞();

    [JsonProperty(PropertyName = "req")]
    public HyperliquidWS_Candle_Params Request;
    protected override int BaseRateWeight => 1;

    #endregion

    #region Constructors

    public HyperliquidWS_AllMids(HyperliquidWS_Candle_Params request)
    {
        Request = request;
    }

    #endregion
}
