/*
 * Action id strings for the orders panel. They cover cancelling all orders, by side, limits or
 * stops, days or GTCs, the selected orders or one order, plus modifying and changing to market.
 */
namespace OrdersPanel.Orders;

public static class Id
{
    public const string CANCEL_ALL = "cancelAll";
    public const string CANCEL_BUY = "cancelBuy";
    public const string CANCEL_SELL = "cancelSell";
    public const string CANCEL_LIMITS = "cancelLimits";
    public const string CANCEL_STOPS = "cancelStops";
    public const string CANCEL_DAYS = "cancelDays";
    public const string CANCEL_GTCS = "cancelGTCs";
    public const string CANCEL_SELECTED = "cancelSelected";
    public const string CANCEL = "cancel";
    public const string MODIFY_ORDER = "modifyOrder";
    public const string CHANGE_TO_MARKET = "changeToMarket";
}
