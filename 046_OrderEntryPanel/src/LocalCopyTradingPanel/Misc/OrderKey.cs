/*
 * Groups an order's symbol, side, type and price levels as value-equal key.
 */
using TradingPlatform.BusinessLayer;


namespace LocalCopyTradingPanel.Misc
{
    internal record OrderKey(string SymbolId, Side Side, string OrderTypeId, double Price, double TriggerPrice, double TrailOffset);
}
