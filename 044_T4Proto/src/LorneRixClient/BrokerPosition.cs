/*
 * Holds one account's net position in one symbol. Position messages set size, side and average
 * price, and separate profit messages set UPL. PositionId joins the account and symbol ids with
 * '_'.
 */
using TradingPlatform.BusinessLayer;
using LorneRix;
using LorneRix.API.REST.Contracts;

namespace LorneRixClient;

/// <summary>
/// Open position data from account position messages.
/// </summary>
internal class BrokerPosition : BrokerItem
{
    public string PositionId => GetPositionId(AccountId, SymbolId);
    public string AccountId { get; set; }
    public string SymbolId { get; set; }
    public DateTime OpenTime { get; set; }
    public Side Side { get; set; }
    public double Quantity { get; set; }
    public double OpenPrice { get; set; }
    public double UPL { get; set; }

    public static string GetPositionId(string account_id, string symbol_id)
    {
        return $"{account_id}_{symbol_id}";
    }

    public void WriteFromPosition(T4Proto.V1.Account.AccountPosition position)
    {
        // Side and quantity come from this net value. Buys 5 and Sells 2 give Buy 3, Buys 1 and
        // Sells 4 give Sell 3, and a flat 0 gives Sell 0.
        var netPosition = position.Buys - position.Sells;

        AccountId = position.AccountId;
        SymbolId = MarketDefinition.낿(
            position.ExchangeId,
            position.ContractId,
            position.MarketId);
        // This is the time the message was applied; no time is read from the message itself.
        OpenTime = DateTime.UtcNow;
        Side = netPosition > 0 ? Side.Buy : Side.Sell;
        Quantity = Math.Abs(netPosition);
        OpenPrice = (double)ValvatixConverters.ToDecimal(position.AverageOpenPrice)!;
    }

    public void WriteFromProfit(T4Proto.V1.Account.AccountPositionProfit profit)
    {
        UPL = profit.Upl;
    }
}
