/*
 * Serializes a type string and the user passed to the constructor; its base rate weight is 2.
 */
namespace HyperliquidVendor.WS.Requests;

internal class HyperliquidWS_RequestUserRateLimit : HyperliquidWS_SymbolRequest
{
    #region Properties

    public override string Type => a.m.낒났();

    protected override int BaseRateWeight => 2;

    #endregion

    #region Constructors

    public HyperliquidWS_RequestUserRateLimit(string user) : base(user)
    {
    }

    #endregion
}
