using TradingPlatform.BusinessLayer;

namespace PrinoZo;

/// <summary>
/// Fixed values of the SoldeZa vendor (the class is not in the repository): the platform its orders carry, the ids
/// the platform gives an order's entry and exit, the order-form key of the margin flag, the order types that always
/// trade on margin, and the number format prices are sent in.
/// </summary>
internal static class SoldeZaConstant
{
    /// <summary>The order platform of orders placed through the exchange's API (the only ones the vendor shows).</summary>
    public const string SupportedOrderPlatform = "api";

    public const string CMOrderIdPrefix = "entry-";
    public const string CMExitOrderIdPrefix = "exit-";

    public const string MarginPropertyKey = global::PrinoZo.Misc.MarginSettingsHelper.IS_MARGIN;

    public const string StopLimit = OrderType.StopLimit;
    public const string StopMarket = OrderType.Stop;

    public const string PriceValidFormat = "0.##########";
}
