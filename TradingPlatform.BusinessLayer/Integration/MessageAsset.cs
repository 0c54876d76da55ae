namespace TradingPlatform.BusinessLayer.Integration;

/// <summary>A currency or coin a vendor offers.</summary>
public partial class MessageAsset : Message
{
    public string Id { get; set; }
    public string Name { get; set; }
    public string Description { get; set; }
    public string IsoCode { get; set; }
    public double MinimumChange { get; set; }
    public bool Closed { get; set; }
}
