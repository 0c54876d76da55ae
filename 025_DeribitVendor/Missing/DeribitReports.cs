// The report generators DeribitTradingVendor.GenerateReport creates are the part's own: deposits are its
// DeribitTransactionLogWaiter (deposit records), withdrawals its API/WithdrawalsReport, both paging on its
// ReportResponseWaiter (aliases in GlobalUsings.cs). Written here from their callers: WithdrawalsReport's base
// PagedReportBase (the same pager under its newer names) and the funding report, on the same pager over the exchange's
// transaction log (private/get_transaction_log, which the part names nowhere: its settlement entries). Resources is
// the part's absent resource table: each text is a marker of its name.
using Newtonsoft.Json;
using TradingPlatform.BusinessLayer;
using DeribitVendor.Properties;
using TradingPlatform.BusinessLayer.Integration;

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
    /// <summary>
    /// The funding history: the settlement entries of the transaction log that carry a funding payment, paged per currency
    /// on the part's pager as its deposits report is; the log goes on by continuation, so offsets past the first page
    /// follow the continuation of the page before.
    /// </summary>
    internal sealed class DeribitFundingReport(DeribitClient client) : ReportResponseWaiter(client)
    {
        private long? continuation;

        protected override int SortedIndex => 0;

        protected override Report BuildReport()
        {
            var report = new Report();
            report.AddColumn(Resources.TIME_COLUMN_NAME, ComparingType.DateTime);
            report.AddColumn(Resources.SYMBOL_COLUMN_NAME, ComparingType.String);
            report.AddColumn(Resources.CURRENCY_COLUMN_NAME, ComparingType.String);
            report.AddColumn(Resources.AMOUNT_COLUMN_NAME, ComparingType.Double);
            report.AddColumn(Resources.POSITION_COLUMN_NAME, ComparingType.Double);
            report.AddColumn(Resources.BALANCE_COLUMN_NAME, ComparingType.Double);
            return report;
        }

        protected override IList<ReportRow> GetPartReportRows(CancellationToken token, CurrencyKind currency, int count, int offset, DateTime startDate, DateTime endDate, out ApiError exception)
        {
            var rows = new List<ReportRow>();
            exception = null;
            PageCount = 0;
            if (offset > 0 && continuation == null)
                return rows;

            var page = _deribitConnector.GetTransactionLog(token, currency, startDate, endDate, "settlement", count, offset > 0 ? continuation : null, out exception);
            if (exception != null || page?.Logs == null)
                return rows;
            PageCount = page.Logs.Length;
            continuation = page.Continuation;

            foreach (var log in page.Logs)
            {
                var time = DateTimeOffset.FromUnixTimeMilliseconds(log.Timestamp).UtcDateTime;
                if (log.InterestPl == null || time < startDate || time > endDate)
                    continue;

                var row = new ReportRow();
                row.AddCell(time, new DateTimeFormattingDescription(time));
                row.AddCell(log.InstrumentName);
                row.AddCell(log.Currency);
                row.AddCell((double)log.InterestPl.Value);
                row.AddCell((double)log.Position);
                row.AddCell((double)log.Balance);
                rows.Add(row);
            }

            return rows;
        }
    }

    /// <summary>A page of private/get_transaction_log.</summary>
    internal class DeribitTransactionLogPage
    {
        [JsonProperty("logs")]
        public DeribitTransactionLogEntry[] Logs { get; set; }

        [JsonProperty("continuation")]
        public long? Continuation { get; set; }
    }

    /// <summary>One transaction-log entry; a settlement's funding payment is its interest_pl.</summary>
    internal class DeribitTransactionLogEntry
    {
        [JsonProperty("timestamp")]
        public long Timestamp { get; set; }

        [JsonProperty("type")]
        public string Type { get; set; }

        [JsonProperty("instrument_name")]
        public string InstrumentName { get; set; }

        [JsonProperty("currency")]
        public string Currency { get; set; }

        [JsonProperty("interest_pl")]
        public decimal? InterestPl { get; set; }

        [JsonProperty("position")]
        public decimal Position { get; set; }

        [JsonProperty("balance")]
        public decimal Balance { get; set; }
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
        internal static string SYMBOL_COLUMN_NAME => "{SYMBOL_COLUMN_NAME}";
        internal static string POSITION_COLUMN_NAME => "{POSITION_COLUMN_NAME}";
        internal static string BALANCE_COLUMN_NAME => "{BALANCE_COLUMN_NAME}";
    }
}

// The deposits report's namespace of reply models; its deposit record is the part's API.Deposit (GlobalUsings.cs).
namespace DeribitVendor.Responses.Private.Methods.UserTradingRelatedMethods
{
}
