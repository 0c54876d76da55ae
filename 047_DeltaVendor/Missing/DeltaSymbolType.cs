namespace DeltaVendor.API.Common;

/// <summary>The kind of a symbol as the vendor serves it (SymbolKind is the name the index model uses).</summary>
internal enum DeltaSymbolType
{
    Unknown,
    Swap,
    Futures,
    Options,
    Spot,
    Index,
}
