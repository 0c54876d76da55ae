namespace TradingPlatform.BusinessLayer;

/// <summary>What the connections screen shows of a live connection.</summary>
public partial class Connection
{
    private int lastProgress;
    private DateTime connectedAt;

    /// <summary>The last connect step reported, as text; none before the first.</summary>
    public string ConnectingProgress => this.lastProgress > 0 ? $"Connecting... {this.lastProgress}%" : null;

    /// <summary>Vendor messages waiting to be processed.</summary>
    public int MessagesQueueDepth => this.messageProcessor?.Count ?? 0;

    /// <summary>Time since the connection was last connected (zero while not connected).</summary>
    public TimeSpan Uptime => this.State == ConnectionState.Connected ? DateTime.UtcNow - this.connectedAt : TimeSpan.Zero;

    /// <summary>Quote subscriptions open on the symbols of this connection.</summary>
    public int TotalSubscriptionsCount => this.BusinessObjects.Symbols.Sum(s => s.SubscriptionsCount);
}
