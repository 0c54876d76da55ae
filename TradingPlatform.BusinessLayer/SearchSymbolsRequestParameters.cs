namespace TradingPlatform.BusinessLayer;

/// <summary>A search of a vendor's instruments by text, optionally within exchanges and kinds.</summary>
public partial class SearchSymbolsRequestParameters : RequestParameters
{
    public override RequestType Type => RequestType.SearchSymbols;

    /// <summary>The connection asked (Core.Instance's look-ups); null asks every connected one.</summary>
    public string ConnectionId { get; set; }

    public string FilterName { get; set; }
    public IList<string> ExchangeIds { get; set; }
    public IList<SymbolType> SymbolTypes { get; set; }
}
