namespace TradingPlatform.BusinessLayer;

/// <summary>A request for the future contracts of a root (or an underlier) on an exchange.</summary>
public partial class GetFutureContractsRequestParameters : RequestParameters
{
    public override RequestType Type => RequestType.GetFutureContracts;

    /// <summary>The connection asked (Core.Instance's look-ups); null asks every connected one.</summary>
    public string ConnectionId { get; set; }

    public string Root { get; set; }
    public string UnderlierId { get; set; }
    public string ExchangeId { get; set; }
}
