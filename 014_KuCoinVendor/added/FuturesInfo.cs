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

    /// <summary>Funding details a contract gives the platform (FuturesContract).</summary>
    internal interface IFundingRateInfo
    {
        double? FundingRate { get; }
        System.DateTime? NextFundingTime { get; }
        bool IsValid { get; }
    }

    /// <summary>Leverage of a contract: the maximum may be unknown, the current one always has a value.</summary>
    internal interface ILeverageInfo
    {
        int? MaxLeverage { get; }
        int CurrentLeverage { get; }
    }
}
