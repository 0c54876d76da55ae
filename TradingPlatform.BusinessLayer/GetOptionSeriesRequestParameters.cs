namespace TradingPlatform.BusinessLayer;

/// <summary>A request for the option expirations of an underlier.</summary>
public partial class GetOptionSeriesRequestParameters : RequestParameters
{
    public override RequestType Type => RequestType.GetOptionSeries;

    /// <summary>The connection asked (Core.Instance's look-ups); null asks every connected one.</summary>
    public string ConnectionId { get; set; }

    public string UnderlierId { get; set; }
    public string ExchangeId { get; set; }
}
