namespace TradingPlatform.BusinessLayer;

/// <summary>The user's symbol maps, and the chains of symbols they make.</summary>
public sealed partial class SymbolsMappingManager
{
    private readonly List<SymbolMap> maps = new();

    public event EventHandler<SymbolsMappingEventArgs> MapAdded;
    public event EventHandler<SymbolsMappingEventArgs> MapUpdating;
    public event EventHandler<SymbolsMappingEventArgs> MapUpdated;
    public event EventHandler<SymbolsMappingEventArgs> MapDeleting;
    public event EventHandler<SymbolsMappingEventArgs> MapDeleted;

    public SymbolMap[] AllMaps
    {
        get
        {
            lock (this.maps)
                return this.maps.ToArray();
        }
    }

    public void Add(SymbolMap map)
    {
        lock (this.maps)
            this.maps.Add(map);
        this.MapAdded?.Invoke(this, new SymbolsMappingEventArgs(map));
    }

    public void Update(SymbolMap map, SymbolMapState newState)
    {
        var previous = map.GetState();
        this.MapUpdating?.Invoke(this, new SymbolsMappingEventArgs(map, previous));
        map.Apply(newState);
        this.MapUpdated?.Invoke(this, new SymbolsMappingEventArgs(map, previous));
    }

    public void Delete(SymbolMap map)
    {
        this.MapDeleting?.Invoke(this, new SymbolsMappingEventArgs(map, map.GetState()));
        lock (this.maps)
            this.maps.Remove(map);
        this.MapDeleted?.Invoke(this, new SymbolsMappingEventArgs(map, map.GetState()));
    }

    /// <summary>The state of the map of a tradable symbol; false where the symbol has none.</summary>
    public bool TryGetSymbolMapState(Symbol symbol, ref SymbolMapState state)
    {
        var map = this.AllMaps.FirstOrDefault(m => Equals(m.TradableSymbol, symbol));
        if (map == null)
            return false;
        state = map.GetState();
        return true;
    }

    /// <summary>The symbol and the symbols that serve its data (by the selector) through active maps, one after another.</summary>
    public IEnumerable<Symbol> GetSymbolsChainRecursive(Symbol symbol, Func<SymbolMapState, Symbol> selector)
    {
        var visited = new HashSet<Symbol>();
        var current = symbol;
        while (current != null && visited.Add(current))
        {
            yield return current;
            var map = this.AllMaps.FirstOrDefault(m => m.IsActive && Equals(m.TradableSymbol, current));
            current = map == null ? null : selector(map.GetState());
        }
    }
}
