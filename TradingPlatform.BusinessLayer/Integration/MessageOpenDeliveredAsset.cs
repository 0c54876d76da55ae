namespace TradingPlatform.BusinessLayer.Integration;

/// <summary>An asset delivered to an account when a deliverable position was settled.</summary>
public class MessageOpenDeliveredAsset : Message
{
    public string Id { get; set; }
    public string AccountId { get; set; }
    public string SymbolId { get; set; }
    public double Quantity { get; set; }
    public DateTime CreationTime { get; set; }
}
