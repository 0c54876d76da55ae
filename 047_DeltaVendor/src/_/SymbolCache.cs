/*
 * Caches assets, indexes and tradable products in tables keyed by each entity's Id as a string,
 * and splits products into spot, perpetual and option tables by contract type. AddSymbol files a
 * product, caches its spot index first and sets the display name that searches match on. Id
 * lookups try products before indexes, and name lookups go through a name-to-id map.
 */
using 냎;
using System.Collections.Concurrent;
namespace 냶;

internal class SymbolCache : IDisposable
{
    /// <summary>
    /// Because all keys are string ids, TryGetAsset converts its long argument, so asset 14 is
    /// looked up as "14".
    /// </summary>
    private readonly IDictionary<string, DeltaAsset> assets;
    private readonly IDictionary<string, DeltaVendor.API.Entities.DeltaIndex> indexes;
    private readonly IDictionary<string, DeltaVendor.API.Products.ProductInfo> spotSymbols;
    private readonly IDictionary<string, DeltaVendor.API.Products.ProductInfo> perpetualSymbols;
    private readonly IDictionary<string, DeltaVendor.API.Products.ProductInfo> optionSymbols;
    private readonly IDictionary<string, string> symbolIds; //Symbolname로 Id찾기
    public IEnumerable<DeltaAsset> Assets => assets.Values;
    public IEnumerable<DeltaVendor.API.Entities.DeltaIndex> IndexSymbols => indexes.Values;
    public IEnumerable<DeltaVendor.API.Products.ProductInfo> SpotSymbols => spotSymbols.Values;
    public IEnumerable<DeltaVendor.API.Products.ProductInfo> PerpetualSymbols => perpetualSymbols.Values;
    public IEnumerable<DeltaVendor.API.Products.ProductInfo> OptionSymbols => optionSymbols.Values;
    public SymbolCache()
    {
        assets = new ConcurrentDictionary<string, DeltaAsset>();
        indexes = new ConcurrentDictionary<string, DeltaVendor.API.Entities.DeltaIndex>();
        spotSymbols = new ConcurrentDictionary<string, DeltaVendor.API.Products.ProductInfo>();
        perpetualSymbols = new ConcurrentDictionary<string, DeltaVendor.API.Products.ProductInfo>();
        optionSymbols = new ConcurrentDictionary<string, DeltaVendor.API.Products.ProductInfo>();
        symbolIds = new Dictionary<string, string>();

    }
    internal void AddSymbol(DeltaVendor.API.Products.ProductInfo symbol)
    {
        // This runs before the switch, so a later product with the same name replaces the id, and
        // a product of an unhandled contract type still enters the name map.
        symbolIds[symbol.SymbolName] = (string)symbol.Id;
        // AddIndex skips an id already cached, so the first index object seen for an id is the one
        // kept.
        if (symbol.SpotIndex != null)
            AddIndex(symbol.SpotIndex);
        switch (symbol.ContractType)
        {
            // Each case replaces any product with the same id in its table and sets FormattedName,
            // which SearchSymbols also matches.
            case DeltaContractType.PerpetualFutures:
                perpetualSymbols[(string)symbol.Id] = symbol;
                symbol.FormattedName = symbol.SymbolName + a.x.낹();
                break;
            case DeltaContractType.Spot:
                spotSymbols[(string)symbol.Id] = symbol;
                // UnderlyingAsset and QuotingAsset must both be set for spot products, or this
                // line throws a NullReferenceException.
                symbol.FormattedName = symbol.UnderlyingAsset.Symbol + a.x.낯() + symbol.QuotingAsset.Symbol + a.x.낪();
                break;
            case DeltaContractType.CallOptions:
            case DeltaContractType.PutOptions:
            case DeltaContractType.TurboCallOptions:
            case DeltaContractType.TurboPutOptions:
                // Options are kept for id lookup only, because SearchSymbols covers just the spot
                // and perpetual tables.
                optionSymbols[(string)symbol.Id] = symbol;
                symbol.FormattedName = symbol.SymbolName;
                if (symbol.SpotIndex != null)
                {
                    // Reads the cached index rather than symbol.SpotIndex, so the flag lands on
                    // whichever object AddIndex kept for that id.
                    if (indexes.TryGetValue((string)symbol.SpotIndex.Id, out var spotIndex))
                        spotIndex.HasAvailableOptions = true;
                    if (symbol.SettlementTime.HasValue)
                        symbol.OptionSerieId = $"{symbol.SpotIndex.SymbolName}{a.x.내()}{symbol.SettlementTime.Value.Date}";
                }
                break;
        }
    }
    /// <summary>
    /// A duplicate id returns false and leaves the cached entry untouched.
    /// </summary>
    internal bool AddIndex(DeltaVendor.API.Entities.DeltaIndex index)
    {
        if (indexes.ContainsKey((string)index.Id))
            return false;
        indexes[(string)index.Id] = index;
        index.FormattedName = index.SymbolName + a.x.낱();
        return true;
    }
    internal bool AddAsset(DeltaAsset asset)
    {
        if (assets.ContainsKey((string)asset.Id))
            return false;
        assets[(string)asset.Id] = asset;
       
        return true;
    }
    internal bool TryGetSymbol(string id, out DeltaVendor.API.Products.ProductInfo symbol)
        => spotSymbols.TryGetValue(id, out symbol) || perpetualSymbols.TryGetValue(id, out symbol) || optionSymbols.TryGetValue(id, out symbol);
    internal bool TryGetIndex(string id, out DeltaVendor.API.Entities.DeltaIndex index)
        => indexes.TryGetValue(id, out index);
    /// <summary>
    /// Products win over an index with the same id; on a miss the out value is null.
    /// </summary>
    internal bool TryGetAnySymbol(string id, out IDeltaSymbol symbol)
    {
        if (TryGetSymbol(id, out DeltaVendor.API.Products.ProductInfo tradableSymbol))
        {
            symbol = tradableSymbol;
            return true;
        }
        if (TryGetIndex(id, out DeltaVendor.API.Entities.DeltaIndex index))
        {
            symbol = index;
            return true;
        }
        symbol = null;
        return false;
    }
    /// <summary>
    /// An unknown name returns false before any table is read.
    /// </summary>
    internal bool TryGetSymbolByName(string symbolName, out IDeltaSymbol symbol)
    {
        symbol = null;
        if (!symbolIds.TryGetValue(symbolName, out string value))
            return false;
        return TryGetAnySymbol(value, out symbol);
    }
    /// <summary>
    /// Scans all assets with a case-sensitive comparison; if several share a symbol, whichever the
    /// dictionary enumerates first is returned.
    /// </summary>
    internal bool TryGetAssetBySymbol(string assetSymbol, out DeltaAsset asset)
    {
        asset = assets.Values.FirstOrDefault(item => item.Symbol == assetSymbol);
        return asset != null;
    }
    internal bool TryGetAsset(long id, out DeltaAsset asset) //id로
        => assets.TryGetValue(id.ToString(), out asset);

    /// <summary>
    /// Runs lazily over the tables' current contents and ignores case, so "btc" finds "BTCUSD"; a
    /// null searchText throws once enumeration starts.
    /// </summary>
    internal IEnumerable<DeltaVendor.API.Products.ProductInfo> SearchSymbols(string searchText)
    {
        foreach (var symbol in SpotSymbols.Concat(PerpetualSymbols))
        {
            if (symbol.SymbolName.Contains(searchText, StringComparison.InvariantCultureIgnoreCase) || symbol.FormattedName.Contains(searchText, StringComparison.InvariantCultureIgnoreCase))
            {
                yield return symbol;
            }
        }
    }
    internal IEnumerable<DeltaVendor.API.Entities.DeltaIndex> SearchIndexes(string searchText)
    {
        foreach (var index in IndexSymbols)
        {
            if (index.SymbolName.Contains(searchText, StringComparison.InvariantCultureIgnoreCase) || index.FormattedName.Contains(searchText, StringComparison.InvariantCultureIgnoreCase))
            {
                yield return index;
            }
        }
    }
    public void Dispose()
    {
        assets.Clear();
        indexes.Clear();
        spotSymbols.Clear();
        perpetualSymbols.Clear();
        optionSymbols.Clear();
    }
}
