namespace TradingPlatform.BusinessLayer;

/// <summary>The symbols mapping panel's operations: maps added, updated and deleted by id.</summary>
public sealed partial class SymbolsMappingManager
{
    /// <summary>Adds a map; refused without a tradable symbol or where the symbol has a map already.</summary>
    public SymbolMap AddSymbolMap(SymbolMappingParameters parameters)
    {
        if (parameters?.TradableSymbol == null)
            throw new ArgumentException("A symbol map needs a tradable symbol");
        if (this.AllMaps.Any(m => Equals(m.TradableSymbol, parameters.TradableSymbol)))
            throw new InvalidOperationException($"{parameters.TradableSymbol.Name} has a map already");

        var map = new SymbolMap(parameters.TradableSymbol);
        map.Apply(parameters.ToState());
        this.Add(map);
        return map;
    }

    public void UpdateSymbolMap(string id, SymbolMappingParameters parameters)
    {
        var map = this.AllMaps.FirstOrDefault(m => m.Id == id) ?? throw new ArgumentException($"No symbol map {id}");
        if (parameters?.TradableSymbol == null)
            throw new ArgumentException("A symbol map needs a tradable symbol");
        if (this.AllMaps.Any(m => m != map && Equals(m.TradableSymbol, parameters.TradableSymbol)))
            throw new InvalidOperationException($"{parameters.TradableSymbol.Name} has a map already");
        this.Update(map, parameters.ToState());
    }

    public void DeleteSymbolMap(string id)
    {
        var map = this.AllMaps.FirstOrDefault(m => m.Id == id);
        if (map != null)
            this.Delete(map);
    }

    public void DeleteAllMaps()
    {
        foreach (var map in this.AllMaps)
            this.Delete(map);
    }
}
