/*
 * Builds the user log report for one currency, one page at a time, through the
 * ReportResponseWaiter base class. Each call fetches up to count records at the given offset from
 * GetUserLogList and drops records created outside the date range. The rest become nine-cell rows
 * in the column order from BuildReport. Creation and update times are converted from Unix
 * milliseconds to UTC.
 */
using System;
using System.Collections.Generic;
using System.Threading;

using DeribitVendor.Core.Enums;
using DeribitVendor.Properties;
using DeribitVendor.Responses.Private.Methods.UserTradingRelatedMethods;

using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace DeribitVendor
{
    internal class DeribitUserLogWaiter : ReportResponseWaiter
    {
        /// <summary>
        /// Index 0 is the Timestamp column, which holds the creation time, so Wait orders user log
        /// rows by when each record was created.
        /// </summary>
        protected override int SortedIndex => 0;

        public DeribitUserLogWaiter(DeribitConnector deribitConnector) : base(deribitConnector)
        {
        }

        protected override Report BuildReport()
        {
            Report report = new Report();

            report.AddColumn(Resources.TIMESTAMP_COLUMN_NAME, ComparingType.DateTime);
            report.AddColumn(Resources.ID_COLUMN_NAME, ComparingType.String);
            report.AddColumn(Resources.CURRENCY_COLUMN_NAME, ComparingType.String);
            report.AddColumn(Resources.DIRECTION_COLUMN_NAME, ComparingType.String);
            report.AddColumn(Resources.AMOUNT_COLUMN_NAME, ComparingType.Double);
            report.AddColumn(Resources.OTHER_SIDE_COLUMN_NAME, ComparingType.String);
            report.AddColumn(Resources.STATUS_COLUMN_NAME, ComparingType.String);
            report.AddColumn(Resources.TYPE_COLUMN_NAME, ComparingType.String);
            report.AddColumn(Resources.LAST_UPDATE_COLUMN_NAME, ComparingType.DateTime);

            return report;
        }

        protected override IList<ReportRow> GetPartReportRows(CancellationToken token, CurrencyType currency, int count, int offset, DateTime startDate,
            DateTime endDate, out JsonRpcError exception)
        {
            List<ReportRow> rows = new List<ReportRow>();

            UserLogRecord[] userLogs = _deribitConnector.GetUserLogList(token, currency, count, offset, out exception);
            // On an error or a null response, an empty list is returned, with exception still set
            // for the caller to check.
            if (exception != null || userLogs == null)
                return rows;

            foreach (UserLogRecord log in userLogs)
            {
                DateTime createTime = DateTimeOffset.FromUnixTimeMilliseconds(log.CreatedTimestamp).UtcDateTime;
                // Both bounds are inclusive and the test uses the creation time, not the last
                // update time.
                if (createTime < startDate || createTime > endDate)
                    continue;

                ReportRow row = new ReportRow();
                DateTime lastUpdateTime = DateTimeOffset.FromUnixTimeMilliseconds(log.UpdatedTimestamp).UtcDateTime;

                // The creation time goes first because the sort in the base class reads cell 0 as
                // a DateTime.
                row.AddCell(createTime, new DateTimeFormattingDescription(createTime));
                row.AddCell(log.Id);
                row.AddCell(log.Currency.GetEnumMember());
                row.AddCell(log.Direction);
                // Amount becomes a double to fit the Double comparing type of the Amount column.
                row.AddCell((double)log.Amount);
                row.AddCell(log.OtherSide);
                row.AddCell(log.State);
                row.AddCell(log.Type);
                row.AddCell(lastUpdateTime, new DateTimeFormattingDescription(lastUpdateTime));
                rows.Add(row);
            }

            return rows;
        }
    }
}
