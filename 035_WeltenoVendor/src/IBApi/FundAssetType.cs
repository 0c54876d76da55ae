namespace IBApi
{
    /// <summary>
    /// Indicates the fund's underlying asset type(s).
    /// </summary>
    public enum FundAssetType
    {
        /// <summary>No asset type.</summary>
        None = 0,
        /// <summary>Others.</summary>
        Others = 1,
        /// <summary>Money market instruments.</summary>
        MoneyMarket = 2,
        /// <summary>Fixed income instruments.</summary>
        FixedIncome = 3,
        /// <summary>Multi-asset instruments.</summary>
        MultiAsset = 4,
        /// <summary>Equity instruments.</summary>
        Equity = 5,
        /// <summary>Sector-specific instruments.</summary>
        Sector = 6,
        /// <summary>Fund with underlying guarantees.</summary>
        Guaranteed = 7,
        /// <summary>Alternative investment instruments.</summary>
        Alternative = 8
    }
}
