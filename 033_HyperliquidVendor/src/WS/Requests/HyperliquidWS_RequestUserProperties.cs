/*
 * Serializes a type string and the user passed to the constructor, with a base rate weight of 2.
 */
namespace HyperliquidVendor.WS.Requests;

internal class HyperliquidWS_RequestUserProperties : HyperliquidWS_SymbolRequest
{
    #region Properties

    public override string Type => a.m.냌();

    protected override int BaseRateWeight => 2;

    #endregion

    #region Constructors

    public HyperliquidWS_RequestUserProperties(string user) : base(user)
    {
    }

    #endregion
}
