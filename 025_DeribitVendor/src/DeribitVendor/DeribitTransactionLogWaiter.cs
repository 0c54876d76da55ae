/*
 * Builds the transfer report for one currency, one page at a time, for the paging in
 * ReportResponseWaiter. Each page comes from GetTransferList on the connector. Its raw length is
 * stored in PageCount before date filtering, so paging continues past pages whose records all fall
 * outside the range. Each kept transfer becomes a seven-cell row, in the same order as the columns
 * from BuildReport. Times are converted from Unix milliseconds to UTC.
 */
using System;
using System.Collections.Generic;
using System.Threading;

using DeribitVendor.Properties;
using DeribitVendor.Responses.Private.Methods.UserTradingRelatedMethods;

using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace DeribitVendor
{
    internal class DeribitTransactionLogWaiter : ReportResponseWaiter
    {
        /// <summary>
        /// Index 5 is the Time column, which holds the received time, so the merged report is
        /// ordered by when each transfer was received.
        /// </summary>
        protected override int SortedIndex => 5;

        public DeribitTransactionLogWaiter(DeribitConnector deribitConnector) : base(deribitConnector)
        {
        }

        protected override Report BuildReport()
        {
            Report report = new Report();

            report.AddColumn(Resources.ADDRESS_COLUMN_NAME, ComparingType.String);
            report.AddColumn(Resources.TRANSACTION_ID_COLUMN_NAME, ComparingType.String);
            report.AddColumn(Resources.CURRENCY_COLUMN_NAME, ComparingType.String);
            report.AddColumn(Resources.AMOUNT_COLUMN_NAME, ComparingType.Double);
            report.AddColumn(Resources.STATUS_COLUMN_NAME, ComparingType.String);
            report.AddColumn(Resources.TIME_COLUMN_NAME, ComparingType.DateTime);
            report.AddColumn(Resources.LAST_UPDATE_COLUMN_NAME, ComparingType.DateTime);

            return report;
        }

        protected override IList<ReportRow> GetPartReportRows(CancellationToken token, CurrencyType currency, int count,
            int offset, DateTime startDate, DateTime endDate, out JsonRpcError exception)
        {
            List<ReportRow> rows = new List<ReportRow>();

            Transfer[] transactionLog = _deribitConnector.GetTransferList(token, currency, count, offset, out exception);
            // A null page leaves PageCount at zero, which ends the paging loop in the base class.
            PageCount = transactionLog?.Length ?? 0;
            if (exception != null || transactionLog == null)
                return rows;

            foreach (Transfer log in transactionLog)
            {
                DateTime createTime = DateTimeOffset.FromUnixTimeMilliseconds(log.ReceivedTimestamp).UtcDateTime;
                // Both bounds are inclusive, so a transfer received exactly at startDate or
                // endDate is kept.
                if (createTime < startDate || createTime > endDate)
                    continue;

                ReportRow row = new ReportRow();
                DateTime lastUpdateTime = DateTimeOffset.FromUnixTimeMilliseconds(log.UpdatedTimestamp).UtcDateTime;

                // Cells must follow the column order from BuildReport, because sorting reads the
                // time cell by its index.
                row.AddCell(log.Address);
                row.AddCell(log.TransactionId);
                row.AddCell(log.Currency.GetEnumMember());
                // Amount is cast to double to match the Double comparing type of its column.
                row.AddCell((double)log.Amount);
                row.AddCell(log.State);
                row.AddCell(createTime, new DateTimeFormattingDescription(createTime));
                row.AddCell(lastUpdateTime, new DateTimeFormattingDescription(lastUpdateTime));

                rows.Add(row);
            }

            return rows;
        }
    }
}
