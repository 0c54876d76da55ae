// The report generators DeribitTradingVendor.GenerateReport creates (deposits, withdrawals, funding), written from
// that caller: each reads a date range; deposits and withdrawals page through private/get_deposits and
// private/get_withdrawals (constants.cs) of every supported currency. The request of the funding history is not named
// anywhere in the part, so that report is refused.
using TradingPlatform.BusinessLayer;
using TradingPlatform.VendorAPI.Deribit;

namespace DeribitVendor
{
    internal abstract class DeribitTransfersReport(DeribitClient client, string method) : IDeribitReport
    {
        private const int PageSize = DeribitConsts.MaxItemsCount;

        public Report Generate(CancellationToken token, DateTime from, DateTime to, out DeribitError error)
        {
            error = null;
            var report = new Report();
            report.AddColumn(Messages.DateTime, ComparingType.DateTime);
            report.AddColumn(nameof(DeribitTransfer.Currency), ComparingType.String);
            report.AddColumn(Messages.Amount, ComparingType.Double);
            report.AddColumn(Messages.Fee, ComparingType.Double);
            report.AddColumn(Messages.State, ComparingType.String);
            report.AddColumn(nameof(DeribitTransfer.TransactionId), ComparingType.String);
            report.AddColumn(nameof(DeribitTransfer.Address), ComparingType.String);

            var rows = new List<(DateTime Time, ReportRow Row)>();
            foreach (var currency in DeribitConsts.SupportedCurrencies)
            {
                for (var offset = 0; ; offset += PageSize)
                {
                    var page = client.GetTransfers(method, token, currency, PageSize, offset, out error);
                    if (error != null)
                        return null;
                    if (page == null)
                        break;

                    foreach (var item in page)
                    {
                        var time = DateTimeOffset.FromUnixTimeMilliseconds(item.CreatedTimestamp != 0 ? item.CreatedTimestamp : item.ReceivedTimestamp).UtcDateTime;
                        if (time < from || time > to)
                            continue;

                        var row = new ReportRow();
                        row.AddCell(time, new DateTimeFormattingDescription(time));
                        row.AddCell(item.Currency);
                        row.AddCell((double)item.Amount);
                        row.AddCell((double)item.Fee, new AssetFormattingDescription(item.Currency, (double)item.Fee, true));
                        row.AddCell(item.State);
                        row.AddCell(item.TransactionId ?? string.Empty);
                        row.AddCell(item.Address ?? string.Empty);
                        rows.Add((time, row));
                    }

                    if (page.Length < PageSize)
                        break;
                }
            }

            report.Rows.AddRange(rows.OrderBy(r => r.Time).Select(r => r.Row));
            return report;
        }
    }

    internal sealed class DeribitDepositsReport(DeribitClient client) : DeribitTransfersReport(client, JRpcMethods.api_private_deposits);

    internal sealed class DeribitWithdrawalsReport(DeribitClient client) : DeribitTransfersReport(client, JRpcMethods.api_private_withdrawals);

    internal sealed class DeribitFundingReport(DeribitClient client) : IDeribitReport
    {
        public Report Generate(CancellationToken token, DateTime from, DateTime to, out DeribitError error)
        {
            error = new DeribitError { Message = Messages.ReportGenerationError };
            return null;
        }
    }
}
