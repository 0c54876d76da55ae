/*
 * Request object naming a user and a coin, each serialized under its own key along with the type;
 * its base rate weight is 20.
 */
namespace HyperliquidVendor.WS.Requests;

using Newtonsoft.Json;

internal class HyperliquidWS_SymbolRequestCandle : HyperliquidWS_SymbolRequest
{
    #region Properties

    public override string Type => a.m.낒낡();

    protected override int BaseRateWeight => 20;

    [JsonProperty(PropertyName = "coin")]
    public string SymbolName { get; set; }

    #endregion

    #region Constructors

    public HyperliquidWS_SymbolRequestCandle(string user, string symbolName) : base(user)
    {
        SymbolName = symbolName;
    }

    #endregion
}
