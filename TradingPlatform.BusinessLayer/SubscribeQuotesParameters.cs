namespace TradingPlatform.BusinessLayer;

/// <summary>Which stream of which symbol a vendor subscribes or unsubscribes.</summary>
public partial class SubscribeQuotesParameters
{
    public string SymbolId { get; set; }
    public SubscribeQuoteType SubscribeType { get; set; }
}
