// The report generators DeribitTradingVendor.GenerateReport creates are the part's own: deposits are its
// DeribitTransactionLogWaiter (deposit records), withdrawals its API/WithdrawalsReport, both paging on its
// ReportResponseWaiter (aliases in GlobalUsings.cs). Written here from their callers: WithdrawalsReport's base
// PagedReportBase (the same pager under its newer names) and the funding report, whose request the part names nowhere,
// so that report is refused. Resources is the part's absent resource table: each text is a marker of its name.
using TradingPlatform.BusinessLayer;

namespace DeribitVendor.API
{
    internal abstract class PagedReportBase(DeribitApiClient client) : ReportResponseWaiter(client)
    {
        protected DeribitApiClient Api => _deribitConnector;

        protected abstract Report CreateReport();

        protected abstract IList<ReportRow> GetRows(CancellationToken cancellationToken, CurrencyKind currency, int offset, int count, DateTime time, DateTime time1, out ApiError error);

        protected sealed override Report BuildReport() => CreateReport();

        protected sealed override IList<ReportRow> GetPartReportRows(CancellationToken token, CurrencyKind currency, int count, int offset, DateTime startDate, DateTime endDate, out ApiError exception) =>
            GetRows(token, currency, offset, count, startDate, endDate, out exception);
    }
}

namespace DeribitVendor
{
    internal sealed class DeribitFundingReport(DeribitClient client) : ReportResponseWaiter(client)
    {
        protected override int SortedIndex => 0;

        protected override Report BuildReport() => new();

        protected override IList<ReportRow> GetPartReportRows(CancellationToken token, CurrencyKind currency, int count, int offset, DateTime startDate, DateTime endDate, out ApiError exception)
        {
            exception = new ApiError { Message = Messages.ReportGenerationError };
            return new List<ReportRow>();
        }
    }
}

namespace DeribitVendor.Properties
{
    internal static class Resources
    {
        internal static string ADDRESS_COLUMN_NAME => "{ADDRESS_COLUMN_NAME}";
        internal static string TRANSACTION_ID_COLUMN_NAME => "{TRANSACTION_ID_COLUMN_NAME}";
        internal static string CURRENCY_COLUMN_NAME => "{CURRENCY_COLUMN_NAME}";
        internal static string AMOUNT_COLUMN_NAME => "{AMOUNT_COLUMN_NAME}";
        internal static string STATUS_COLUMN_NAME => "{STATUS_COLUMN_NAME}";
        internal static string TIME_COLUMN_NAME => "{TIME_COLUMN_NAME}";
        internal static string LAST_UPDATE_COLUMN_NAME => "{LAST_UPDATE_COLUMN_NAME}";
    }
}

// The deposits report's namespace of reply models; its deposit record is the part's API.Deposit (GlobalUsings.cs).
namespace DeribitVendor.Responses.Private.Methods.UserTradingRelatedMethods
{
}
