// Stands in for: the LMAX broker's web sites as 060's browser accounts read them: the trading site's order history and
// account statement exports and the account site's trade statement, as CSV records of the broker's own orders, fills,
// commission charges and realised profits/losses in a range (UTC, both ends in). Each record is quoted (the part strips one character at each
// end of a record); the sites' record and field separators are the caller's, since the part reads them from its hidden
// table (markers here).
using System.Globalization;
using Com.Lmax.Api.Order;
using Com.Lmax.Api.OrderBook;

namespace LmaxServer;

public sealed partial class LmaxBroker
{
    private const string TimeFormat = "yyyy-MM-dd HH:mm:ss";

    /// <summary>An entry of the account's statement: what was debited or credited, the balance after it, the fill it is for.</summary>
    private sealed record Entry(DateTime Time, string Type, string Description, decimal Debit, decimal Credit, decimal Balance, long Reference);

    /// <summary>The orders placed from <paramref name="from"/> to <paramref name="to"/> (UTC, both ends in), oldest first.</summary>
    public (DateTime Time, Order Order)[] OrdersBetween(DateTime from, DateTime to)
    {
        lock (sync) return placed.Where(p => p.Time >= from && p.Time <= to).ToArray();
    }

    /// <summary>The instrument's aggressive commission on a fill: per contract where it has one, else its rate per 10,000 of notional; at least its minimum.</summary>
    private static decimal CommissionOf(Instrument instrument, decimal quantity, decimal price)
    {
        var terms = instrument.Commercial;
        decimal commission = terms.AggressiveCommissionPerContract is decimal perContract && perContract != 0
            ? perContract * Math.Abs(quantity)
            : (terms.AggressiveCommissionRate ?? 0m) * Math.Abs(quantity) * instrument.Contract.ContractSize * price / 10000m;
        return Math.Max(commission, terms.MinimumCommission);
    }

    private void Charge(Deal deal, decimal profit)
    {
        var order = deal.Execution.Order;
        string description = $"{instruments[order.InstrumentId].Name} order {order.OrderId} fill {deal.Execution.ExecutionId}";
        order.Commission += deal.Commission;
        Balance -= deal.Commission;
        ledger.Add(new Entry(deal.Time, "Commission", description, deal.Commission, 0m, Balance, deal.Execution.ExecutionId));
        if (profit == 0)
            return;
        Balance += profit;
        ledger.Add(new Entry(deal.Time, "Realised Profit/Loss", description, Math.Max(-profit, 0m), Math.Max(profit, 0m), Balance, deal.Execution.ExecutionId));
    }

    /// <summary>The trading site's order history: an order placed in the range a record.</summary>
    public string OrderHistoryCsv(DateTime from, DateTime to, string recordSeparator, string fieldSeparator)
    {
        lock (sync)
            return Csv(new[] { "Time", "Order Id", "Instruction Id", "Instrument", "Account", "Side", "Time In Force", "Filled Quantity",
                    "Average Price", "Status", "Order Type", "Quantity", "Limit Price", "Stop Price", "Commission", "Instrument Id",
                    "Stop Loss Offset", "Take Profit Offset", "Cancelled Quantity" },
                placed.Where(p => p.Time >= from && p.Time <= to).Select(p =>
                {
                    var order = p.Order;
                    var orderFills = fills.Where(f => f.Execution.Order == order).ToList();
                    decimal filled = orderFills.Sum(f => Math.Abs(f.Execution.Quantity));
                    return new[]
                    {
                        Time(p.Time), order.OrderId, order.InstructionId, instruments[order.InstrumentId].Name, Text(order.AccountId),
                        order.Quantity > 0 ? "Buy" : "Sell", order.TimeInForce.ToString(), Text(filled),
                        filled == 0 ? "" : Text(orderFills.Sum(f => Math.Abs(f.Execution.Quantity) * f.Execution.Price) / filled),
                        IsWorking(order) ? "Working" : order.CancelledQuantity != 0 ? "Cancelled" : "Filled", order.OrderType.ToString(),
                        Text(Math.Abs(order.Quantity)), Text(order.LimitPrice), Text(order.StopPrice), Text(order.Commission),
                        Text(order.InstrumentId), Text(order.StopLossOffset), Text(order.StopProfitOffset), Text(order.CancelledQuantity),
                    };
                }), recordSeparator, fieldSeparator);
    }

    /// <summary>The trading site's account statement: a debit or credit of the account in the range a record.</summary>
    public string AccountStatementCsv(DateTime from, DateTime to, string recordSeparator, string fieldSeparator)
    {
        lock (sync)
            return Csv(new[] { "Time", "Type", "Description", "Currency", "Debit", "Credit", "Balance", "Reference" },
                ledger.Where(e => e.Time >= from && e.Time <= to).Select(e => new[]
                {
                    Time(e.Time), e.Type, e.Description, account.Currency, e.Debit == 0 ? "" : Text(e.Debit),
                    e.Credit == 0 ? "" : Text(e.Credit), Text(e.Balance), Text(e.Reference),
                }), recordSeparator, fieldSeparator);
    }

    /// <summary>The account site's trade statement: a fill in the range a record, its quantity signed (negative: a sell).</summary>
    public string TradeStatementCsv(DateTime from, DateTime to, string recordSeparator, string fieldSeparator)
    {
        lock (sync)
            return Csv(new[] { "Trade Id", "Account", "Time", "Quantity", "Price", "Currency", "Order Type", "Instrument", "Instrument Id",
                    "Order Id", "Commission", "Contract Size", "Notional", "Instruction Id" },
                fills.Where(f => f.Time >= from && f.Time <= to).Select(f =>
                {
                    var order = f.Execution.Order;
                    var instrument = instruments[order.InstrumentId];
                    return new[]
                    {
                        Text(f.Execution.ExecutionId), Text(order.AccountId), Time(f.Time), Text(f.Execution.Quantity), Text(f.Execution.Price),
                        instrument.Contract.Currency, order.OrderType.ToString(), instrument.Name, Text(instrument.Id), order.OrderId,
                        Text(f.Commission), Text(instrument.Contract.ContractSize),
                        Text(Math.Abs(f.Execution.Quantity) * instrument.Contract.ContractSize * f.Execution.Price), order.InstructionId,
                    };
                }), recordSeparator, fieldSeparator);
    }

    private static string Csv(string[] header, IEnumerable<string[]> records, string recordSeparator, string fieldSeparator) =>
        string.Concat(records.Prepend(header).Select(r => "\"" + string.Join(fieldSeparator, r) + "\"" + recordSeparator));

    private static string Time(DateTime time) => time.ToString(TimeFormat, CultureInfo.InvariantCulture);

    private static string Text(decimal? value) => value?.ToString(CultureInfo.InvariantCulture) ?? "";
}
