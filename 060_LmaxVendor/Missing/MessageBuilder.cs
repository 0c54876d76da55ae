using Com.Lmax.Api;
using TradingPlatform.BusinessLayer;

namespace LMAXVendor
{
    /// <summary>
    /// AccountMessageGenerator's name for the report builders (LMAXReport): the daily trades report, and the texts its
    /// page values are normalized with.
    /// </summary>
    internal static class MessageBuilder
    {
        /// <summary>A number as a page shows it: an optional sign, digits and their separators.</summary>
        internal const string DigitOrComa = @"-?\d[\d.,]*";

        /// <summary>Go-betweens for the page's group and decimal separators (no number holds them).</summary>
        internal const string NumSeparator = "{NumSeparator}";
        internal const string DledDecSeparator = "{DledDecSeparator}";

        internal static Report Build(ReportRequestParameters parameters, LmaxClient client, LmaxModule module, LmaxHelper helper, string accountName) =>
            LMAXReport.BuildTradesReport(parameters, client, (낗.AccountSiteAccount)module, (낗.TradingSiteAccount)helper, accountName);
    }
}
