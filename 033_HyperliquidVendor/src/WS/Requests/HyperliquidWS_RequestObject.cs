/*
 * Adds the type key to the base request and leaves each concrete request to supply its value.
 */
namespace HyperliquidVendor.WS.Requests;

using Newtonsoft.Json;

internal abstract class HyperliquidWS_RequestObject : HyperliquidWS_BaseRequest
{
    #region Properties

    [JsonProperty(PropertyName = "type")]
    public abstract string Type { get; }

    #endregion
}
