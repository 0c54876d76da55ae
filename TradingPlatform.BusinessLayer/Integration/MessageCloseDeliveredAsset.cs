namespace TradingPlatform.BusinessLayer.Integration;

/// <summary>A delivered asset (by id) that is gone.</summary>
public class MessageCloseDeliveredAsset : Message
{
    public string Id { get; set; }
}
