/// <summary>
/// Contract for a scalping plugin's hotkey actions. It covers market, bid and ask orders on each
/// side, cancelling orders by side, type and near or far placement, closing, flattening and
/// reversing, break-even and SL/TP adjustment, and toggles for keyboard trading and the toolbar. It
/// lives in the global namespace, and ILadderHotKeyHandler extends it.
/// </summary>
interface IScalperHotKeyBaseHandler
{
    string PluginShortName { get; }

    void SellMarket();
    void SellBid();
    void SellAsk();
    void BuyMarket();
    void BuyBid();
    void BuyAsk();
    void CancelAllOrders();
    void CloseAllPositions();
    void Flatten();
    void ReversePosition();
    void BreakEven();
    void AdjustSlTp();
    void CancelLimitOrders();
    void CancelStopOrder();
    void CancelBuyOrders();
    void CancelNearBuyOrder();
    void CancelNearBuyLimitOrder();
    void CancelNearBuyStopOrder();
    void CancelFarBuyOrder();
    void CancelFarBuyLimitOrder();
    void CancelFarBuyStopOrder();
    void CancelSellOrders();
    void CancelNearSellOrder();
    void CancelNearSellLimitOrder();
    void CancelNearSellStopOrder();
    void CancelFarSellOrder();
    void CancelFarSellLimitOrder();
    void CancelFarSellStopOrder();
    void ToggleKeyboardTrading();
    void ToggleTradingToolbar();
    void ReverseAndCancel();
    void MatchQuantityToPositionSize();
}
