namespace IBApi
{
    /// <summary>
    /// Indicates the fund's distribution policy.
    /// </summary>
    public enum FundDistributionPolicyIndicator
    {
        /// <summary>No distribution policy.</summary>
        None = 0,
        /// <summary>Accumulation fund where income is reinvested.</summary>
        AccumulationFund = 1,
        /// <summary>Income fund where income is distributed to investors.</summary>
        IncomeFund = 2,
    }
}
