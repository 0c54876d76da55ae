/*
 * Base class that each symbol kind extends: subclasses supply the type, id, name, inverse flag and
 * multiplier, and IsIndex is true only when SymbolType is Index or PremiumIndex.
 */
using KuCoinVendor.Api;

namespace KuCoinVendor.Futures
{
    internal abstract class KuCoinSymbol
    {
        internal abstract KuCoinSymbolType SymbolType { get; }

        internal abstract string SymbolId { get; }

        internal abstract string Name { get; }

        public abstract bool IsInverse { get; }

        public abstract double? ContractMultiplier { get; }

        public bool IsIndex => SymbolType == KuCoinSymbolType.Index || SymbolType == KuCoinSymbolType.PremiumIndex;
    }
}
