using TradingPlatform.BusinessLayer;

namespace OrderEntryPanel;

/// <summary>Symbol comparisons of the order entry's button actions.</summary>
internal static class SymbolExtensions
{
    /// <summary>Whether the two symbols are one (the same id on the same connection); false where either is missing.</summary>
    public static bool IsSameAs(Symbol symbol, Symbol other) => symbol != null && symbol.IsSameAs(other);
}
