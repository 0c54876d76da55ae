/*
 * Root of every request. It carries a rate weight that callers can raise through
 * AdditionalRateWeight, which is kept out of the JSON. By default it serializes the request's own
 * public members.
 */
namespace HyperliquidVendor.WS.Requests;

using Newtonsoft.Json;

internal abstract class HyperliquidWS_BaseRequest
{
    #region Properties

    [JsonIgnore] public int AdditionalRateWeight;
    [JsonIgnore]
    protected abstract int BaseRateWeight { get; }
    [JsonIgnore]
    public virtual int RateWeight => BaseRateWeight + AdditionalRateWeight;

    #endregion

    #region Methods

    public virtual string ToJson()
    {
        return JsonConvert.SerializeObject(this);
    }

    #endregion
}
