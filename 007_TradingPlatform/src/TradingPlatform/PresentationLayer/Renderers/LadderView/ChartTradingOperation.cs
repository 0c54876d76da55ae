/*
 * Trading operations started from a chart: placing, cancelling, moving and modifying orders;
 * closing, closing all and rolling back positions; placing, modifying and removing SL and TP; and
 * a breakeven point and action buttons. ContextMenu is set to 100, away from the sequential values
 * 0 to 21.
 */
namespace TradingPlatform.PresentationLayer.Renderers.LadderView
{
    public enum ChartTradingOperation
    {
        None,
        PlaceNewOrder,
        CancelOrder,
        CancelOrdersAccount,
        CancelOrdersSymbol,
        ChangeToMarket,
        MoveOrder,
        ModifyOrderPosition,
        ClosePosition,
        CloseAllPosition,
        RollbackPosition,
        PlaceSL,
        PlaceTP,
        ModifySL,
        ModifyTP,
        RemoveSL,
        RemoveTP,
        ActionButton,
        BreakevenPoint,
        CloseFewOrders,
        CloseFewPositions,
        MoveStopLimitLimitPrice,
        // 046's chart panel: open the chart's context menu (ChartVisualTrading)
        ContextMenu = 100
    }
}
