/*
 * Closes a position by sending an exit request for its symbol and account to the order engine;
 * both must be found in the caches. As with cancelling, success is returned once the request is
 * sent, without waiting for a server reply.
 */
using com.prideren.rapi;
using TradingPlatform.BusinessLayer;

namespace WeltenoVendor
{
    public sealed partial class WeltenoVendor
    {
        public override TradingOperationResult ClosePosition(ClosePositionRequestParameters parameters)
        {
            if (!this.rSymbolsCache.TryGetValue(parameters.Position.Symbol.Id, out RefDataInfo rSymbol))
                return TradingOperationResult.CreateError(parameters.RequestId, "Unknown symbol");

            if (!this.rAccountsCache.TryGetValue(parameters.Position.Account.Id, out AccountInfo rAccount))
                return TradingOperationResult.CreateError(parameters.RequestId, "Unknown account");

            DebugLog(
                $"Close position. Sym. = {rSymbol.TradingSymbol ?? rSymbol.Symbol}; Acc. = {rAccount.AccountId}",
                "ClosePosition");

            // The trading symbol is preferred over the plain symbol, as when orders are built. The
            // call is serialised with other engine calls through tradingOperationLocker.
            lock (this.tradingOperationLocker)
                this.oEngine.exitPosition(rAccount,
                    rSymbol.Exchange,
                    rSymbol.TradingSymbol ?? rSymbol.Symbol,
                    Constants.ORDER_ENTRY_TYPE_AUTO,
                    null,
                    null,
                    string.Empty,
                    null,
                    parameters.RequestId);

            return TradingOperationResult.CreateSuccess(parameters.RequestId);
        }
    }
}
