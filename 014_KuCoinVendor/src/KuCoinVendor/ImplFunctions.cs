/*
 * Declares three symbol capabilities: an order price lookup, the same lookup with a margin mode,
 * and an availability check. All three extend ISymbolResolver, so any implementer also resolves
 * symbols by name.
 */
using KuCoinVendor.Futures;
using KuCoinVendor.Internal;
using TradingPlatform.BusinessLayer;
namespace KuCoinVendor
{
    internal interface IOrderPriceProvider : ISymbolResolver
    {
        double? GetOrderPrice(KuCoinSymbol symbol, string side, OrderRequestParameters order);
    }
    internal interface ISymbolAvailability : ISymbolResolver
    {
        bool IsAvailable(KuCoinSymbol symbol);
    }
    internal interface IMarginOrderPriceProvider : ISymbolResolver
    {
        double? GetOrderPrice(KuCoinSymbol symbol, string side, MarginModeCode marginMode, OrderRequestParameters order);
    }
}
