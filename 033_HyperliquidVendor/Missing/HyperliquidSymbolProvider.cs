using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using HyperliquidVendor.Internal;

namespace HyperliquidVendor;

/// <summary>
/// The symbols and assets read at connect (perpetuals and spot pairs), looked up by id.
/// </summary>
internal class HyperliquidSymbolProvider
{
    private readonly ConcurrentDictionary<string, HyperliquidSymbolInfo> symbols = new();
    private readonly ConcurrentDictionary<string, HyperliquidAssetInfo> assets = new();

    public void Add(HyperliquidSymbolInfo symbol) => symbols.TryAdd(symbol.Id, symbol);

    public void AddAsset(HyperliquidAssetInfo asset) => assets.TryAdd(asset.AssetId, asset);

    public IEnumerable<HyperliquidSymbolInfo> GetAllSymbols() => symbols.Values.OrderBy(s => s.Index);

    /// <summary>
    /// Symbols whose id or terminal name contains the filter, ignoring case; an empty filter gives all.
    /// </summary>
    public IEnumerable<HyperliquidSymbolInfo> GetAllSymbols(string filter)
    {
        if (string.IsNullOrEmpty(filter))
            return GetAllSymbols();
        return GetAllSymbols().Where(s => (s.Id?.Contains(filter, StringComparison.OrdinalIgnoreCase) ?? false)
            || (s.TerminalName?.Contains(filter, StringComparison.OrdinalIgnoreCase) ?? false));
    }

    public IEnumerable<HyperliquidAssetInfo> GetAllAssetInfo() => assets.Values;

    public bool TryGetSymbolFromId(string id, out HyperliquidSymbolInfo symbol)
    {
        symbol = null;
        return id != null && symbols.TryGetValue(id, out symbol);
    }

    public bool TryGetSymbolFromName(string name, out HyperliquidSymbolInfo symbol)
    {
        symbol = symbols.Values.FirstOrDefault(s => s.Name == name);
        return symbol != null;
    }
}
