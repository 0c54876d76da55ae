using DeltaVendor.API.Models;

namespace 냶;

/// <summary>
/// A symbol of the exchange as the vendor caches and streams it: a tradable product (ProductInfo) or an index
/// (DeltaIndex). The Has* flags say which market-data streams apply to it.
/// </summary>
internal interface IDeltaSymbol
{
    DeltaIdentifier Id { get; }
    string SymbolName { get; }
    string FormattedName { get; }
    DeltaSymbolType SymbolType { get; }
    bool HasMarkData { get; }
    bool HasQuotesData { get; }
    bool HasOrderBookData { get; }
}
