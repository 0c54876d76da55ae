/*
 * Cancels an order by account and order id. It validates both, then sends the cancel to the order
 * engine under the shared trading lock. Success is returned right after the call, without waiting
 * for any reply, so it only means the request was sent.
 */
using com.prideren.rapi;
using TradingPlatform.BusinessLayer;

namespace WeltenoVendor
{
    public sealed partial class WeltenoVendor
    {
        public override TradingOperationResult CancelOrder(CancelOrderRequestParameters parameters)
        {
            if (!this.rAccountsCache.TryGetValue(parameters.Order.Account.Id, out AccountInfo rAccount))
                return TradingOperationResult.CreateError(parameters.RequestId, "Unknown account");

            if (string.IsNullOrEmpty(parameters.OrderId))
                return TradingOperationResult.CreateError(parameters.RequestId, "Unknown order id");

            DebugLog(
                $"Cancel order. OrderId = {parameters.OrderId}; Acc. = {rAccount.AccountId}",
                "CancelOrder");

            // The lock serialises this call with every other engine call that takes
            // tradingOperationLocker.
            lock (this.tradingOperationLocker)
                this.oEngine.cancelOrder(rAccount,
                    parameters.OrderId,
                    Constants.ORDER_ENTRY_TYPE_AUTO,
                    null,
                    string.Empty,
                    null,
                    parameters.RequestId);

            return TradingOperationResult.CreateSuccess(parameters.RequestId);
        }
    }
}
