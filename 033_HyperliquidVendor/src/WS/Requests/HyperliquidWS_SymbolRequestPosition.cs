/*
 * Request object that serializes a type string and the user, with a base rate weight of 20.
 */
namespace HyperliquidVendor.WS.Requests;

using Newtonsoft.Json;

internal class HyperliquidWS_SymbolRequestPosition : HyperliquidWS_SymbolRequest
{
    #region Properties

    public override string Type => a.m.낒낲();

    protected override int BaseRateWeight => 20;

    #endregion

    #region Constructors

    public HyperliquidWS_SymbolRequestPosition(string user) : base(user) { }

    #endregion
}
