/*
 * Declares an internal contract for resolving platform symbols to Bybit symbol data and asset
 * values.
 */
namespace BybitV5Vendor
{
    internal interface ISymbolLookup
    {
        /// <summary>
        /// Both lookups take nullable arguments and report success through their boolean result.
        /// </summary>
        bool TryGetAssetValue(TradingPlatform.BusinessLayer.Symbol? symbol, TradingPlatform.BusinessLayer.Asset? asset, out double value);
        bool TryGetBybitSymbol(TradingPlatform.BusinessLayer.Symbol? symbol, out BybitV5API.API.Models.BybitSymbol? bybitSymbol);
    }
}
