// The vendor's texts (BitfinexVendor.Misc.Localization), absent from the repository: written from their callers' names.
using TradingPlatform.BusinessLayer;

namespace BitfinexVendor.Misc
{
    internal static class Localization
    {
        public const string VendorName = "Bitfinex";
        public const string ExchangeName = "Bitfinex";
        public const string OtherSourceCategory = "Bitfinex";
        public const string Cancelled = "Connection cancelled";
        public const string InvalidSymbol = "Invalid symbol: ";
        public const string ErrorUpdatingDerivativesStatus = "Error updating derivatives status: ";
        public const string GLOBALSYMBOLUSEDEFAULTALGORITHM = "GLOBAL_SYMBOL_USE_DEFAULT_ALGORITHM";

        public const string HistoryAggregationTick = HistoryAggregationIds.Tick;
        public const string HistoryAggregationTime = HistoryAggregationIds.Time;

        // symbol ids and names
        public const string SymbolKeyPrefix = "t";
        public const string SymbolNameToken = "-PERP";
        public const string SymbolDescriptionSlashToken = "/";
        public const string SymbolDescriptionUnderscoreToken = "_";
        public const string Level2 = "L2_";

        // additional symbol info: margin
        public const string Group = "Margin trading";
        public const string Margin = "Margin";
        public const string InitialMargin = "Initial margin";
        public const string MinimumMargin = "Minimum margin";

        // additional symbol info: perpetual futures (ids, then titles and tooltips)
        public const string FuturesGroup = "Futures";
        public const string FuturesCategory = "FuturesInsuranceFund";
        public const string FuturesTime = "FuturesNextFundingTime";
        public const string FuturesAccrued = "FuturesNextFundingAccrued";
        public const string FuturesSteps = "FuturesNextFundingSteps";
        public const string FuturesFundingFactor = "FuturesCurrentFunding";
        public const string FuturesMinClamp = "FuturesMinClamp";
        public const string FuturesMaxClamp = "FuturesMaxClamp";
        public const string InsuranceFundBalance = "Insurance fund balance";
        public const string InsuranceFundBalanceToolTip = "Balance of the insurance fund";
        public const string NexFundingTimestamp = "Next funding time";
        public const string NextFundingTimestampToolTip = "Time of the next funding event";
        public const string NextFundingAccrued = "Next funding accrued";
        public const string NextFundingAccruedToolTip = "Funding accrued for the next funding event";
        public const string NextFundingSteps = "Next funding steps";
        public const string NextFundingStepsToolTip = "Steps of funding accrued for the next funding event";
        public const string CurrentFunding = "Current funding";
        public const string CurrentFundingToolTip = "Funding rate of the current period";
        public const string FuturesMinClampTitle = "Min clamp";
        public const string FuturesMinClampHint = "Lower bound of the funding rate";
        public const string FuturesMaxClampTitle = "Max clamp";
        public const string FuturesMaxClampHint = "Upper bound of the funding rate";

        public static string FormatErrorMessage(string method, string symbol) => $"{method} failed for {symbol}";
    }
}
