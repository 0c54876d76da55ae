namespace TradingPlatform.BusinessLayer
{
    public partial class Symbol
    {
        /// <summary>The root a futures contract belongs to (its root, else its underlier); null for other symbols.</summary>
        public string BaseSymbol => !string.IsNullOrEmpty(this.Root) ? this.Root : this.UnderlierId;

        /// <summary>Whether the symbol is a futures contract whose root is known (so its sibling contracts can be found).</summary>
        public bool IsContractAddInfoAvailable => this.SymbolType == SymbolType.Futures && !string.IsNullOrEmpty(this.BaseSymbol);

        /// <summary>The contract's root and expiration, where available.</summary>
        public ContractAddInfo ContractAddInfo => this.IsContractAddInfoAvailable ? new ContractAddInfo(this.BaseSymbol, this.ExpirationDate) : null;

        /// <summary>An offset (e.g. the chart ruler's tick count) as a plain number.</summary>
        public string FormatOffset(double offset) => this.FormatOffset(offset, null);
    }

    /// <summary>A futures contract's place among its root's contracts.</summary>
    public sealed class ContractAddInfo
    {
        public ContractAddInfo(string baseSymbol, DateTime expirationDate)
        {
            this.BaseSymbol = baseSymbol;
            this.ExpirationDate = expirationDate;
        }

        public string BaseSymbol { get; }
        public DateTime ExpirationDate { get; }
    }
}
