namespace TradingPlatform.BusinessLayer;

/// <summary>An exchange (market) of a connection's instruments.</summary>
public partial class Exchange
{
    public string Id { get; internal set; }
    public string ExchangeName { get; internal set; }
    public string ConnectionId { get; internal set; }

    public override string ToString() => this.ExchangeName ?? this.Id;
}
