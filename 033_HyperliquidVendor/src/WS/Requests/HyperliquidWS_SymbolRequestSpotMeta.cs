/*
 * Request object that serializes a type string and the user; its base rate weight is 20.
 */
namespace HyperliquidVendor.WS.Requests;

internal class HyperliquidWS_SymbolRequestSpotMeta : HyperliquidWS_SymbolRequest
{
    #region Properties

    public override string Type => a.m.낒낕();

    protected override int BaseRateWeight => 20;

    #endregion

    #region Constructors

    public HyperliquidWS_SymbolRequestSpotMeta(string user) : base(user) { }

    #endregion
}
