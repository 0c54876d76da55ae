/*
 * Maps the fund distribution policy enum to and from its wire codes and display names through two
 * arrays indexed by the enum's numeric value, so both arrays must keep the enum's member order.
 */
using System.Diagnostics.CodeAnalysis;

namespace IBApi
{
    public enum FundDistributionPolicyIndicator
    {
        None, AccumulationFund, IncomeFund
    }

    [SuppressMessage("ReSharper", "InconsistentNaming")]
    public static class CFundDistributionPolicyIndicator
    {
        public static readonly string[] values = { "None", "N", "Y" };
        public static readonly string[] names = { "None", "Accumulation Fund", "Income Fund" };

        public static string getFundDistributionPolicyIndicatorName(this FundDistributionPolicyIndicator e)
        {
            return CFundDistributionPolicyIndicator.names[(int)e];
        }

        public static FundDistributionPolicyIndicator getFundDistributionPolicyIndicator(string value)
        {
            // Null reads as "None" and gives index 0; "N" gives AccumulationFund; an unlisted code
            // gives -1, which no enum member has.
            return (FundDistributionPolicyIndicator)System.Array.IndexOf(
                CFundDistributionPolicyIndicator.values, value ?? "None");
        }
    }
}
