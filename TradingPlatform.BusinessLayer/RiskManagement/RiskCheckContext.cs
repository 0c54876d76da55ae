namespace TradingPlatform.BusinessLayer.RiskManagement;

/// <summary>An order the risk rules check: its request, account, symbol and the check's time (UTC).</summary>
public class RiskCheckContext
{
    public PlaceOrderRequestParameters Request { get; init; }
    public Account Account { get; init; }
    public Symbol Symbol { get; init; }
    public DateTime UtcNow { get; init; }

    /// <summary>The signed quantity the order adds (buy +, sell −).</summary>
    public double SignedQuantity => this.Request.Side == Side.Buy ? this.Request.Quantity : -this.Request.Quantity;

    /// <summary>The account's net open quantity per symbol id (buy +, sell −).</summary>
    public Dictionary<string, double> NetPositions()
        => (this.Account?.Connection?.BusinessObjects.Positions ?? Array.Empty<Position>())
            .Where(p => p.Account == this.Account && p.Symbol != null)
            .GroupBy(p => p.Symbol.Id)
            .ToDictionary(g => g.Key, g => g.Sum(p => p.Side == Side.Buy ? p.Quantity : -p.Quantity));

    /// <summary>The account's trades (kept by its connection).</summary>
    public IEnumerable<Trade> Trades()
        => (this.Account?.Connection?.BusinessObjects.Trades ?? Array.Empty<Trade>()).Where(t => t.Account == this.Account);

    public static double PnLValue(Trade trade) => trade.NetPnl?.Value ?? trade.GrossPnl?.Value ?? 0;
}
