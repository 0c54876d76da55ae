namespace TradingPlatform.BusinessLayer.Integration;

/// <summary>
/// A trading signal a vendor publishes (or publishes again with new values, under the same id): the core keeps it as a
/// <see cref="TradingSignal"/> of the connection until the connection ends.
/// </summary>
public class MessageTradingSignal : Message
{
    public string SignalId { get; set; }
    public string Ticker { get; set; }
    public string Root { get; set; }
    public Side Side { get; set; }
    public OrderTypeBehavior OrderTypeBehavior { get; set; }
    public double EntryPrice { get; set; } = double.NaN;
    public double TargetPrice { get; set; } = double.NaN;
    public double StopPrice { get; set; } = double.NaN;
    public double Confidence { get; set; } = double.NaN;
    public double Profitability { get; set; } = double.NaN;
    public string Status { get; set; }
    public string Description { get; set; }
    public string Details { get; set; }
    public string Source { get; set; }
    public string Duration { get; set; }
    public DateTime Published { get; set; }
    public DateTime Updated { get; set; }
    public DateTime ExpiresAt { get; set; }
}
