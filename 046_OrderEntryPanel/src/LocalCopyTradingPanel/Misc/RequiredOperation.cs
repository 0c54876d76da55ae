/*
 * Order actions to carry out: None, or place, modify, cancel or link.
 */
namespace LocalCopyTradingPanel.Misc;

public enum RequiredOperation
{
    None,
    PlaceOrder,
    PlaceOrderAggressive,
    ModifyOrder,
    ModifyToAggressiveZone,
    CancelOrder,
    LinkOrders
}
