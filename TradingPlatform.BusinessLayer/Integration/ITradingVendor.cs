namespace TradingPlatform.BusinessLayer.Integration;

/// <summary>The part of a vendor that trades: accounts, orders, positions, trades (a sub-vendor of a <see cref="MultiVendor"/>).</summary>
public interface ITradingVendor
{
    IList<MessageAccount> GetAccounts(CancellationToken token);

    IList<MessageCryptoAssetBalances> GetCryptoAssetBalances(CancellationToken token);

    IList<MessageOpenOrder> GetPendingOrders(CancellationToken token);

    IList<MessageOpenPosition> GetPositions(CancellationToken token);

    IList<OrderType> GetAllowedOrderTypes(CancellationToken token);

    TradingOperationResult PlaceOrder(PlaceOrderRequestParameters parameters);

    TradingOperationResult ModifyOrder(ModifyOrderRequestParameters parameters);

    TradingOperationResult CancelOrder(CancelOrderRequestParameters parameters);

    TradingOperationResult ClosePosition(ClosePositionRequestParameters parameters);

    IList<MessageOrderHistory> GetOrdersHistory(OrdersHistoryRequestParameters parameters);

    IList<MessageTrade> GetTrades(TradesHistoryRequestParameters parameters);
}
