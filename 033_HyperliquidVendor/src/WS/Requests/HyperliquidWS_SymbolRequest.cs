/*
 * Base class for request objects that name a user. The constructor stores the user, which
 * serializes under the user key alongside the type.
 */
namespace HyperliquidVendor.WS.Requests;

using Newtonsoft.Json;

internal abstract class HyperliquidWS_SymbolRequest : HyperliquidWS_RequestObject
{
    #region Properties

    [JsonProperty(PropertyName = "user")]
    public string User { get; set; }

    #endregion

    #region Constructors

    public HyperliquidWS_SymbolRequest(string user)
    {
        User = user;
    }

    #endregion
}
