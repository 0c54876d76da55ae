/*
 * Builds a report by pulling paged records from the connector for each supported currency and
 * merging them. Wait loops over the currencies and calls GetReportRows, which pages through the
 * subclass's GetPartReportRows in steps of 1000. The loop stops once PageCount is zero after a
 * page. Subclasses supply the column layout and the rows for each page. Any error ends the whole
 * call with a null report, and the merged rows are sorted ascending by the DateTime cell at
 * SortedIndex.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;


using TradingPlatform.BusinessLayer;

namespace DeribitVendor
{
    internal abstract class ReportResponseWaiter
    {
        /// <summary>
        /// Used both as the record count for each request and as the offset step, so offsets run 0,
        /// 1000, 2000 and onward.
        /// </summary>
        private const int MaxRecordsPerRequestCount = 1000;

        protected readonly DeribitConnector _deribitConnector;
        /// <summary>
        /// Must name a cell added as a DateTime, or the cast in CompareByUpdateTime throws.
        /// </summary>
        protected abstract int SortedIndex { get; }

        /// <summary>Records in the page last fetched, before date filtering.</summary>
        protected int PageCount;

        public ReportResponseWaiter(DeribitConnector deribitConnector)
        {
            _deribitConnector = deribitConnector;
        }
        
        protected abstract Report BuildReport();
        protected abstract IList<ReportRow> GetPartReportRows(CancellationToken token, CurrencyType currencyType, int count, int offset,
            DateTime startDate, DateTime endDate, out JsonRpcError exception);

        /// <summary>
        /// Pages until the exchange returns no records; the offset advances by the records asked for.
        /// </summary>
        protected virtual IList<ReportRow> GetReportRows(CancellationToken token, CurrencyType currency,
            DateTime startDate,
            DateTime endDate, out JsonRpcError exception)
        {
            exception = null;
            List<ReportRow> rows = new List<ReportRow>();
            int currentOffset = 0;
            bool responseContinues = true;

            while (responseContinues)
            {
                IList<ReportRow> responseRows =
                    GetPartReportRows(token, currency, MaxRecordsPerRequestCount, currentOffset, startDate, endDate,
                        out exception);

                // On error, the rows gathered so far are returned with exception set, and Wait
                // then discards them.
                if (exception != null)
                    break;

                // An empty page from the exchange is the end.
                responseContinues = PageCount > 0;
                currentOffset += MaxRecordsPerRequestCount;

                // A non-empty page keeps its rows even when date filtering left none of them, and
                // paging goes on.
                if (responseContinues)
                    rows.AddRange(responseRows);
            }

            return rows;
        }

        public Report Wait(CancellationToken token,DateTime startDate, DateTime endDate, out JsonRpcError exception)
        {
            List<ReportRow> rows = new List<ReportRow>();

            exception = null;

            foreach (CurrencyType currency in DeribitConsts.SupportedCurrencies)
            {
                IList<ReportRow> responseRows =
                    GetReportRows(token, currency, startDate, endDate, out exception);
                // A failure for any one currency also drops the rows already gathered for the
                // other currencies.
                if (exception != null)
                    return null;

                rows.AddRange(responseRows);
            }
            
            // List.Sort is not stable, so rows with equal times may come out in any order.
            rows.Sort(CompareByUpdateTime);

            Report report = BuildReport();

            report.Rows = rows.ToList();

            return report;
        }

        /// <summary>
        /// Compares whichever cells SortedIndex names. For the transfer log that is the received
        /// time, not the last update time.
        /// </summary>
        private int CompareByUpdateTime(ReportRow row1, ReportRow row2)
        {
            return ((DateTime)row1.Cells[SortedIndex].Value).CompareTo((DateTime)row2.Cells[SortedIndex].Value);
        }
    }
}
