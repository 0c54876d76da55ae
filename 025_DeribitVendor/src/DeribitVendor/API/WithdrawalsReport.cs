/*
 * Builds a paged withdrawals report. CreateReport fixes ten columns. GetRows fetches one page of
 * withdrawals for a currency from the API client, keeps only those created within the requested
 * window, and turns each into a row whose cells follow the column order. PageCount records the raw
 * page size, taken before the date filter.
 */
using DeribitVendor.API;
using System;
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace DeribitVendor.API
{
    internal class WithdrawalsReport : PagedReportBase
    {
        /// <summary>
        /// Index 0 is the Created column, the first column added in CreateReport.
        /// </summary>
        protected override int SortedIndex => 0;

        public WithdrawalsReport(DeribitApiClient client) : base(client)
        {
        }

        /// <summary>
        /// Column order here must match the AddCell order in GetRows, because cells are added by
        /// position.
        /// </summary>
        protected override Report CreateReport()
        {
            Report r = new Report();


            r.AddColumn(StringTable.CreatedColumn(), ComparingType.DateTime);
            r.AddColumn(StringTable.ConfirmedColumn(), ComparingType.DateTime);
            r.AddColumn(StringTable.IdColumn(), ComparingType.String);
            r.AddColumn(StringTable.TransactionIdColumn(), ComparingType.String);
            r.AddColumn(StringTable.CurrencyColumn(), ComparingType.String);
            r.AddColumn(StringTable.AmountColumn(), ComparingType.Double);
            r.AddColumn(StringTable.FeeColumn(), ComparingType.Double);
            r.AddColumn(StringTable.PriorityColumn(), ComparingType.String);
            r.AddColumn(StringTable.StateColumn(), ComparingType.String);
            r.AddColumn(StringTable.UpdatedColumn(), ComparingType.DateTime);
            return r;
        }

        protected override IList<ReportRow> GetRows(
            System.Threading.CancellationToken cancellationToken,
            CurrencyKind currency,
            int offset,
            int count,
            DateTime time,
            DateTime time1,
            out ApiError error)
        {
            List<ReportRow> res = new List<ReportRow>();

            var data = Api.GetWithdrawals(cancellationToken, currency, offset, count, out error);
            // Counts what the API returned, before the date filter below. It is zero when no data
            // came back, including on error.
            PageCount = data?.Length ?? 0;
            if (error != null || data == null)
                return res;

            foreach (var item in data)
            {
                var itimedt = DateTimeOffset.FromUnixTimeMilliseconds(item.CreatedTimestamp).UtcDateTime;
                // Both bounds are inclusive: a withdrawal created exactly at time or at time1 is
                // kept.
                if (itimedt < time || itimedt > time1)
                    continue;
                ReportRow rr = new ReportRow();
                var utimedt = DateTimeOffset.FromUnixTimeMilliseconds(item.UpdatedTimestamp).UtcDateTime;
                // A confirmed timestamp of 0 converts to 1970-01-01 00:00 UTC, not to an empty
                // cell.
                var ctimedt = DateTimeOffset.FromUnixTimeMilliseconds(item.ConfirmedTimestamp).UtcDateTime;
                var c = item.Currency.GetEnumMember();
                rr.AddCell(itimedt, new DateTimeFormattingDescription(itimedt));
                rr.AddCell(ctimedt, new DateTimeFormattingDescription(ctimedt));
                rr.AddCell(item.Id);
                rr.AddCell(item.TransactionId);
                rr.AddCell(c);
                rr.AddCell((double)item.Amount);
                // Amount and fee are cast to double to fit the Double columns. The fee also
                // carries an asset formatter tied to currency c.
                rr.AddCell((double)item.Fee, new AssetFormattingDescription(c, (double)item.Fee, true));
                rr.AddCell(item.Priority);
                rr.AddCell(item.State);
                rr.AddCell(utimedt, new DateTimeFormattingDescription(utimedt));
                res.Add(rr);
            }

            return res;
        }
    }
}
