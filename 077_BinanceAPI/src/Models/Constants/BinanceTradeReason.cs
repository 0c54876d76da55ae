/*
 * Trade reason strings: a regular market trade or the insurance fund.
 */
namespace BinanceAPI.Models.Constants;

public static class BinanceTradeReason
{
    public const string MARKET = "MARKET";
    public const string INSURANCE_FUND = "INSURANCE_FUND";
}
