using TradingPlatform.BusinessLayer;

namespace CryptoComVendor.Protocol.V2
{
    /// <summary>
    /// The balance calculator TradingCompositeVendor.CreateBalanceCalculator makes for its own vendor (nothing calls
    /// that method); it holds the vendor it was made for.
    /// </summary>
    internal class BalanceCalculator : IBalanceCalculator
    {
        private readonly TradingCompositeVendor vendor;

        public BalanceCalculator(TradingCompositeVendor vendor) => this.vendor = vendor;

        public void Dispose() { }
    }
}
