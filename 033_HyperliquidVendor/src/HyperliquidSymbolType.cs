/*
 * Separates spot symbols from perpetual contract symbols.
 */
namespace HyperliquidVendor;

public enum HyperliquidSymbolType
{
    Spot,
    Perpetual
}
