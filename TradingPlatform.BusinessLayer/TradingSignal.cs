namespace TradingPlatform.BusinessLayer;

/// <summary>
/// A trading signal (orderentry): a ticker to trade, its side and order type, the entry price and the stop and target
/// prices (NaN or 0 where the signal gives none). An order entry panel opened with a signal builds its order from it.
/// </summary>
public partial class TradingSignal
{
    public string Ticker { get; set; }
    public Side Side { get; set; }
    public OrderTypeBehavior OrderTypeBehavior { get; set; }
    public double EntryPrice { get; set; } = double.NaN;
    public double StopPrice { get; set; } = double.NaN;
    public double TargetPrice { get; set; } = double.NaN;

    /// <summary>The signal's symbol among the connected connections' symbols (by name, else by id).</summary>
    public bool TryFindSymbol(out Symbol symbol)
    {
        var symbols = Core.Instance.Symbols;
        symbol = symbols.FirstOrDefault(s => string.Equals(s.Name, this.Ticker, StringComparison.OrdinalIgnoreCase))
                 ?? symbols.FirstOrDefault(s => string.Equals(s.Id, this.Ticker, StringComparison.OrdinalIgnoreCase));
        return symbol != null;
    }

    public override string ToString() => $"{this.Side} {this.Ticker} {this.OrderTypeBehavior} @ {this.EntryPrice}";
}
