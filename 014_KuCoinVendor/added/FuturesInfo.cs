global using IFundingRateInfo = KuCoinVendor.Internal.IFundingInfo;
global using ILeverageInfo = KuCoinVendor.Internal.ILeverageInfo;

namespace KuCoinVendor.Api
{
    /// <summary>The kind of a futures-market symbol (FuturesContract decides it from its expiry).</summary>
    internal enum KuCoinSymbolType
    {
        Futures,
        Perpetual,
        Index,
        PremiumIndex
    }
}

namespace KuCoinVendor
{
    /// <summary>
    /// What the part's IAccountSnapshotLoader (Internal/CJ.2.cs) loads: nothing in the build loads one, so it holds no
    /// members.
    /// </summary>
    internal class AccountSnapshot
    {
    }
}
