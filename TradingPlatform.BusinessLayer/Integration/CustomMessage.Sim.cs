namespace TradingPlatform.BusinessLayer.Integration;

public abstract partial class CustomMessage
{
    /// <summary>The connection whose vendor sent the message (set by the core as it hands the message on).</summary>
    public string ConnectionId { get; set; }
}
