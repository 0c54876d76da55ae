/*
 * String constants naming instrument types, all written in lowercase and with spaces between
 * words.
 */
namespace SelmeRen.API.Models.Constants
{
    /// <summary>
    /// Compare against these exact strings, because default string equality is case-sensitive;
    /// multiword values such as FUTURE_OPTION hold "future option" with a space, not an underscore.
    /// </summary>
    public static class SelmeRenInstrumentType
    {
        public const string EQUITY = "equity";
        public const string CASH = "cash";
        public const string BOND = "bond";
        public const string COMPOSITE = "composite";
        public const string FUTURE = "future";
        public const string FUTURE_OPTION = "future option";
        public const string FOREX = "forex";
        public const string INDEX = "index";
        public const string MUTUAL_FUND = "mutual fund";
        public const string MONEY_MARKET_FUND = "money market fund";
        public const string MARKET_STATISTIC = "market statistic";
        public const string EQUITY_OPTION = "equity option";
        public const string GOVERNMENT_BOND = "government bond";
        public const string MUNICIPAL_BOND = "municipal bond";
        public const string CORPORATE_BOND = "corporate bond";
        public const string ETF = "etf";
        public const string UNKNOWN = "unknown";
        public const string RATE = "rate";
    }
}
