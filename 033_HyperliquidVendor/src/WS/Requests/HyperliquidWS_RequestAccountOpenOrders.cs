/*
 * Request object with a fixed type string and no further fields; its base rate weight is 20.
 */
namespace HyperliquidVendor.WS.Requests;

internal class HyperliquidWS_RequestAccountOpenOrders : HyperliquidWS_RequestObject
{
    #region Properties

    public override string Type => a.m.낒냮();

    protected override int BaseRateWeight => 20;

    #endregion
}
