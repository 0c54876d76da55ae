/*
 * Groups the symbol, side, quantity, mark and order prices, and leverage that an order's margin
 * request needs.
 */
using TradingPlatform.BusinessLayer;
using Newtonsoft.Json;
using Asset = TradingPlatform.BusinessLayer.Asset;

namespace BinanceVendor.Trading
{
    /// <summary>
    /// Positional record: value equality and init-only properties named after each parameter.
    /// </summary>
    internal record OrderMarginRequest(
         string SymbolId,
         Side Side,
         double Quantity,
         double MarkPrice,
         double OrderPrice,
         int Leverage
     );
}
