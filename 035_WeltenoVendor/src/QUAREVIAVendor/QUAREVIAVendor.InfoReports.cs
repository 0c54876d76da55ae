/*
 * Routes information reports from the server to the waiter registered for the report's request id,
 * and prepares the static regex used for maturity codes. ProcessInfoReport finds the waiter in
 * requestsCache. On success, subscription or update statuses it stores the sub-report that matches
 * the waiter's response type, and it reports failures to the user and the log. A waiter is marked
 * finished from the report's IsReportComplete flag, so multi-part responses collect in list
 * waiters until the final part arrives.
 */
using System.Collections.Generic;
using System.Text.RegularExpressions;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using AccountsReport = TradingAccount2.AccountsReport;
using CurrencyRatesReport = TradingAccount2.CurrencyRatesReport;
using ContractMetadata = Metadata2.ContractMetadata;
using OptionMaturityListReport = Metadata2.OptionMaturityListReport;
using InstrumentGroupReport = Metadata2.InstrumentGroupReport;
using ContributorMetadataReport = Metadata2.ContributorMetadataReport;
using HistoricalOrdersReport = TradeRouting2.HistoricalOrdersReport;
using InformationReport = WebAPI2.InformationReport;
namespace QUAREVIAVendor
{
    public sealed partial class QUAREVIAVendor : Vendor
    {
        #region Private Classes

        /// <summary>
        /// Информация о последней котировке
        /// </summary>
        private class LastQuoteInfo
        {
            /// <summary>
            /// Время последней котировки
            /// </summary>
            public long Timestamp { get; set; }

            /// <summary>
            /// Пройдена ли котировка с уникальным временем 
            /// </summary>
            public bool IsQuoteWithUniqueTimeWasSent { get; set; }
        }

        #endregion

        #region Constructors

        /// <summary>
        /// Runs once before the type is first used, so every instance shares the compiled regex.
        /// </summary>
        static QUAREVIAVendor()
        {
            // Accepts exactly one month letter from F, G, H, J, K, M, N, Q, U, V, X, Z followed by
            // two digits. For "M07" the groups give month "M" and year "07", while "A07" and "M7"
            // fail.
            parceMaturityDateRegex = new Regex("^(?<month>([FGHJKMNQUVXZ]))(?<year>(\\d{2}))$", RegexOptions.Compiled);
        }

        #endregion

        #region Private Methods

        private void ProcessInfoReport(InformationReport informationReport)
        {
            // Reports whose id has no waiter are dropped without logging, even failures.
            if (!requestsCache.TryGetValue((int)informationReport.Id, out var waiter))
                return;

            switch ((InformationReport.StatusCode)informationReport.status_code)
            {
                case InformationReport.StatusCode.StatusCodeSuccess:
                case InformationReport.StatusCode.StatusCodeSubscribed:
                case InformationReport.StatusCode.StatusCodeUpdate:
                {
                    // Only the first non-null sub-report in this chain is used. It is stored only
                    // when the waiter's generic type matches; otherwise the response is left
                    // untouched.
                    if (informationReport.AccountsReport != null)
                    {
                        if (waiter is ResponseWaiter<AccountsReport> accountsReportWaiter)
                            accountsReportWaiter.Response = informationReport.AccountsReport;
                    }
                    else if (informationReport.CurrencyRatesReport != null)
                    {
                        if (waiter is ResponseWaiter<CurrencyRatesReport> currencyRatesReportWaiter)
                            currencyRatesReportWaiter.Response = informationReport.CurrencyRatesReport;
                    }
                    else if (informationReport.SymbolResolutionReport != null)
                    {
                        // Symbol resolution stores only the nested contract metadata, not the
                        // whole report.
                        if (waiter is ResponseWaiter<ContractMetadata> symbolResolutionReportWaiter)
                            symbolResolutionReportWaiter.Response = informationReport.SymbolResolutionReport.ContractMetadata;
                    }
                    else if (informationReport.OptionMaturityListReport != null)
                    {
                        if (waiter is ResponseWaiter<OptionMaturityListReport> optionMaturityListReportWaiter)
                            optionMaturityListReportWaiter.Response = informationReport.OptionMaturityListReport;
                    }
                    else if (informationReport.InstrumentGroupReport != null)
                    {
                        // List waiters append each part and rely on Response already holding a
                        // list. Single-value waiters overwrite their Response on every update.
                        if (waiter is ResponseWaiter<List<InstrumentGroupReport>> instrumentGroupReportWaiter)
                            instrumentGroupReportWaiter.Response.Add(informationReport.InstrumentGroupReport);
                    }
                    else if (informationReport.SessionInformationReport != null)
                    {
                        if (waiter is ResponseWaiter<TradingSession2.SessionInformationReport> sessionInformationReportWaiter)
                            sessionInformationReportWaiter.Response = informationReport.SessionInformationReport;
                    }
                    else if (informationReport.HistoricalOrdersReport != null)
                    {
                        if (waiter is ResponseWaiter<List<HistoricalOrdersReport>> historicalOrdersReportWaiter)
                            historicalOrdersReportWaiter.Response.Add(informationReport.HistoricalOrdersReport);
                    }
                    else if (informationReport.ContributorMetadataReport != null)
                    {
                        if (waiter is ResponseWaiter<List<ContributorMetadataReport>> contributorMetadataReportWaiter)
                            contributorMetadataReportWaiter.Response.Add(informationReport.ContributorMetadataReport);
                    }
                    break;
                }
                case InformationReport.StatusCode.StatusCodeFailure:
                    // A failure is shown to the user as a refused deal ticket carrying the server
                    // text, then logged; any other status is only logged.
                    PushMessage(MessageDealTicket.CreateRefuseDealTicket(informationReport.TextMessage));
                    Core.Instance.Loggers.Log($"Report fail: status - {informationReport.status_code}; message: {informationReport.TextMessage}", LoggingLevel.System);
                    break;
                default:
                    Core.Instance.Loggers.Log($"Report fail: status - {informationReport.status_code}; message: {informationReport.TextMessage}", LoggingLevel.System);
                    break;
            }

            // Set after every status, including failure, so a failure report that is not marked
            // complete leaves the waiter unfinished.
            waiter.isFinish = informationReport.IsReportComplete;
        }
        #endregion
    }
}
