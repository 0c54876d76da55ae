namespace TradingPlatform.BusinessLayer;

/// <summary>A look-up of one instrument of a vendor by its id.</summary>
public partial class GetSymbolRequestParameters : RequestParameters
{
    public override RequestType Type => RequestType.GetSymbol;

    /// <summary>The connection asked (Core.Instance's look-ups); null asks every connected one.</summary>
    public string ConnectionId { get; set; }

    public string SymbolId { get; set; }
}
