namespace TradingPlatform.BusinessLayer;

public partial class SubscribeQuotesParameters
{
    public SubscribeQuotesParameters()
    { }

    public SubscribeQuotesParameters(string symbolId, SubscribeQuoteType subscribeType)
    {
        this.SymbolId = symbolId;
        this.SubscribeType = subscribeType;
    }
}
