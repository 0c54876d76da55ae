using TradingPlatform.BusinessLayer.Integration;

namespace TradingPlatform.BusinessLayer;

/// <summary>
/// A trading signal as a connection's object (046's signals panel and notification center): published by the
/// connection's vendor (<see cref="MessageTradingSignal"/>), kept by the core under the connection and its id.
/// </summary>
public partial class TradingSignal : BusinessObject, IUniqueID
{
    public string Id { get; internal set; }
    public Connection Connection { get; internal set; }

    /// <summary>The connection's id and the signal's id: one row, one notice target per signal.</summary>
    public string UniqueId => $"{this.ConnectionId}|{this.Id}";

    public string Root { get; set; }
    /// <summary>How sure the source is, as a fraction (0.73 = 73 %).</summary>
    public double Confidence { get; set; } = double.NaN;
    /// <summary>The expected profit, as a fraction of the entry price.</summary>
    public double Profitability { get; set; } = double.NaN;
    public string Status { get; set; }
    public string Description { get; set; }
    public string Details { get; set; }
    public string Source { get; set; }
    public string Duration { get; set; }
    public DateTime Published { get; set; }
    public DateTime Updated { get; set; }
    public DateTime ExpiresAt { get; set; }

    protected override string GetConnectionId() => this.Connection?.Id;

    /// <summary>Takes the values the vendor published.</summary>
    internal void Update(MessageTradingSignal message)
    {
        this.Ticker = message.Ticker;
        this.Root = message.Root;
        this.Side = message.Side;
        this.OrderTypeBehavior = message.OrderTypeBehavior;
        this.EntryPrice = message.EntryPrice;
        this.TargetPrice = message.TargetPrice;
        this.StopPrice = message.StopPrice;
        this.Confidence = message.Confidence;
        this.Profitability = message.Profitability;
        this.Status = message.Status;
        this.Description = message.Description;
        this.Details = message.Details;
        this.Source = message.Source;
        this.Duration = message.Duration;
        this.Published = message.Published;
        this.Updated = message.Updated == default ? message.Published : message.Updated;
        this.ExpiresAt = message.ExpiresAt;
    }
}
