/*
 * Request object with a fixed type string and no further fields; its base rate weight is 20.
 */
namespace HyperliquidVendor.WS.Requests;

internal class HyperliquidWS_RequestAccountHistoricalOrders : HyperliquidWS_RequestObject
{
    #region Properties

    public override string Type => a.m.낒냼();

    protected override int BaseRateWeight => 20;

    #endregion
}
