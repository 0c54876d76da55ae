// The asset the symbol provider lists (HyperliquidInternalVendor.Convert, ISymbolsProvider's AssetInfo) is the part's
// HyperliquidSymbol: an asset id paired with its display name.
global using HyperliquidAssetInfo = HyperliquidVendor.HyperliquidSymbol;
