/*
 * Keeps a plugin's used symbols refreshed when symbol maps are added, updated or deleted.
 * Initialize subscribes to the core mapping events and Dispose unsubscribes. For each change, the
 * service selects the plugin's used symbols whose own active map draws any data role from a chain
 * that contains the changed map's symbol for that role. Updates and deletions are captured before
 * the change and kept by map Id until the matching after-event. For an update, the symbols found
 * before and after are merged. For a deletion, the symbols from before are used, because after
 * deletion the map can no longer be matched.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Plugins.Services.SymbolsMapping;

public class SymbolsMappingPluginService : IPluginService, IDisposable
{
    private ISymbolsMappingDependency symbolsMappingDependency;
    /// <summary>
    /// Symbols found in the Updating event, keyed by map Id. OnMapUpdated reads the entry and
    /// removes it.
    /// </summary>
    private readonly Dictionary<string, Symbol[]> updatingMaps;
    /// <summary>
    /// Symbols found in the Deleting event, keyed by map Id. OnMapDeleted reads the entry and
    /// removes it.
    /// </summary>
    private readonly Dictionary<string, Symbol[]> deletingMaps;

    public SymbolsMappingPluginService()
    {
        this.updatingMaps = [];
        this.deletingMaps = [];
    }

    public void Initialize(IPlugin plugin)
    {
        // The plugin must implement ISymbolsMappingDependency, or this cast throws.
        this.symbolsMappingDependency = (ISymbolsMappingDependency)plugin;
        Core.Instance.SymbolsMapping.MapAdded += this.OnMapAdded;
        Core.Instance.SymbolsMapping.MapUpdating += OnMapUpdating;
        Core.Instance.SymbolsMapping.MapUpdated += OnMapUpdated;
        Core.Instance.SymbolsMapping.MapDeleting += OnMapDeleting;
        Core.Instance.SymbolsMapping.MapDeleted += OnMapDeleted;
    }

    public void Dispose()
    {
        Core.Instance.SymbolsMapping.MapAdded -= this.OnMapAdded;
        Core.Instance.SymbolsMapping.MapUpdating -= OnMapUpdating;
        Core.Instance.SymbolsMapping.MapUpdated -= OnMapUpdated;
        Core.Instance.SymbolsMapping.MapDeleting -= OnMapDeleting;
        Core.Instance.SymbolsMapping.MapDeleted -= OnMapDeleted;
        this.symbolsMappingDependency = null;
    }

    private void OnMapAdded(object sender, SymbolsMappingEventArgs e)
    {
        if (!e.SymbolMap.IsActive)
            return;

        var symbols = this.GetSymbols(e.SymbolMap.GetState()).ToArray();
        if (symbols.Length == 0)
            return;

        this.symbolsMappingDependency.UpdateSymbols(symbols);
    }

    private void OnMapUpdating(object sender, SymbolsMappingEventArgs e)
    {
        if (!e.SymbolMap.IsActive)
            return;

        var symbols = this.GetSymbols(e.SymbolMap.GetState()).ToArray();
        if (symbols.Length == 0)
            return;

        // Symbols found under the old state, kept so that symbols which stop matching after the
        // update still get refreshed.
        this.updatingMaps[e.SymbolMap.Id] = symbols;
    }

    private void OnMapUpdated(object sender, SymbolsMappingEventArgs e)
    {
        // The handler skips only when the map is inactive both before and after. An
        // active-to-inactive change still refreshes, so symbols from the Updating event get
        // reloaded.
        if (!e.SymbolMap.IsActive && e.PreviousState.IsActive == e.SymbolMap.IsActive) 
            return;

        var symbols = this.GetSymbols(e.SymbolMap.GetState()).ToArray();

        Symbol[] union;
        // If nothing was stored, for example because the map was inactive before, only the symbols
        // found under the new state are used. Union drops duplicates.
        union = this.updatingMaps.TryGetValue(e.SymbolMap.Id, out var changeableSymbols) ? symbols.Union(changeableSymbols).ToArray() : symbols;
        // The entry is removed even when the handler then returns early, so a stale entry never
        // carries over to a later update.
        this.updatingMaps.Remove(e.SymbolMap.Id);

        if (union.Length == 0)
            return;

        this.symbolsMappingDependency.UpdateSymbols(union);
    }

    private void OnMapDeleting(object sender, SymbolsMappingEventArgs e)
    {
        if (!e.SymbolMap.IsActive)
            return;

        var symbols = this.GetSymbols(e.SymbolMap.GetState()).ToArray();
        if (symbols.Length == 0)
            return;

        this.deletingMaps[e.SymbolMap.Id] = symbols;
    }

    private void OnMapDeleted(object sender, SymbolsMappingEventArgs e)
    {
        // A deletion is reported only if OnMapDeleting stored symbols, which needs an active map
        // with at least one related symbol.
        if (!this.deletingMaps.TryGetValue(e.SymbolMap.Id, out var changableSymbols))
            return;

        this.deletingMaps.Remove(e.SymbolMap.Id);

        this.symbolsMappingDependency.UpdateSymbols(changableSymbols);
    }

    /// <summary>
    /// The sequence is evaluated lazily, and each caller forces it with ToArray.
    /// </summary>
    private IEnumerable<Symbol> GetSymbols(SymbolMapState symbolState)
    {
        foreach (var symbol in this.symbolsMappingDependency.GetUsedSymbols())
        {
            if (this.IsRelatedToImitatedSymbol(symbol, symbolState))
                yield return symbol   ;
        }
    }

    private bool IsRelatedToImitatedSymbol(Symbol relatedSymbol, SymbolMapState symbolState)
    {
        // The first map whose tradable symbol equals the used symbol is chosen. A symbol with no
        // map, or only an inactive one, is not related.
        var symbolMap = Core.Instance.SymbolsMapping.AllMaps.FirstOrDefault(t => Equals(relatedSymbol, t.TradableSymbol));
        if (symbolMap is not { IsActive: true })
            return false;

        // Quotes, tick history, minute history, day history and volume analysis are checked in
        // turn. The first match returns true.
        if (IsRelatedToSymbol(symbolMap.QuotesSymbol, symbolState, x => x.QuotesSymbol))
            return true;

        if (IsRelatedToSymbol(symbolMap.TickHistorySymbol, symbolState, x => x.TickHistorySymbol))
            return true;

        if (IsRelatedToSymbol(symbolMap.MinuteHistorySymbol, symbolState, x => x.MinuteHistorySymbol))
            return true;

        if (IsRelatedToSymbol(symbolMap.DayHistorySymbol, symbolState, x => x.DayHistorySymbol))
            return true;

        if (IsRelatedToSymbol(symbolMap.VolumeAnalysisSymbol, symbolState, x => x.VolumeAnalysisSymbol))
            return true;

        return false;

        // Takes the chain that the core mapping builds from the symbol for one role, and tests
        // whether any entry equals the changed map's symbol for that same role.
        static bool IsRelatedToSymbol(Symbol symbol, SymbolMapState symbolState, Func<SymbolMapState, Symbol> func) =>
            Core.Instance.SymbolsMapping.GetSymbolsChainRecursive(symbol, func).ToArray().Any(x => Equals(x, func(symbolState)));
    }
}
