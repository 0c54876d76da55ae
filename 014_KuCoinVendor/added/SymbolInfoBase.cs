namespace KuCoinVendor.Common
{
    /// <summary>The kind of a symbol the part's symbol models say they are (SpotSymbol: Spot).</summary>
    internal enum SymbolKind
    {
        Spot
    }

    /// <summary>What the part's symbol models (SpotSymbol) override: kind, id, name, inverse and multiplier.</summary>
    internal abstract class SymbolInfoBase
    {
        internal abstract SymbolKind SymbolType { get; }

        internal abstract string SymbolId { get; }

        internal abstract string Name { get; }

        public abstract bool IsInverse { get; }

        public abstract double? ContractMultiplier { get; }
    }

    /// <summary>A symbol that can be traded (SpotSymbol says so); nothing more is asked of it.</summary>
    internal interface ITradableSymbol
    {
    }
}
