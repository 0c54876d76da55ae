namespace TradingPlatform.BusinessLayer.Integration;

/// <summary>One expiration of an underlier's options.</summary>
public partial class MessageOptionSerie : Message
{
    public string Id { get; set; }
    public string Name { get; set; }
    public string UnderlierId { get; set; }
    public string ExchangeId { get; set; }
    public DateTime ExpirationDate { get; set; }
}
