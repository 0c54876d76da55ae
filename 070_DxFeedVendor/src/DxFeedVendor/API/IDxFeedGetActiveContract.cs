/*
 * Contract for resolving a futures root to its active contract's symbol info, with cancellation.
 */
using TradingPlatform.BusinessLayer.Integration;

namespace DxFeedVendor.API
{
    interface IDxFeedGetActiveContract
    {
        MessageSymbolInfo GetActiveFuturesContract(string root, CancellationToken token);
    }
}
