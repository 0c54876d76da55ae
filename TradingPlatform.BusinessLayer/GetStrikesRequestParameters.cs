namespace TradingPlatform.BusinessLayer;

/// <summary>A request for the options (strikes) of one expiration of an underlier.</summary>
public partial class GetStrikesRequestParameters : RequestParameters
{
    public override RequestType Type => RequestType.GetStrikes;

    /// <summary>The connection asked (Core.Instance's look-ups); null asks every connected one.</summary>
    public string ConnectionId { get; set; }

    public string UnderlierId { get; set; }
    public string SerieId { get; set; }
    public string ExchangeId { get; set; }
    public DateTime ExpirationDate { get; set; }
}
