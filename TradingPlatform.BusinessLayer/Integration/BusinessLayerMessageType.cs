namespace TradingPlatform.BusinessLayer.Integration;

/// <summary>The kinds of messages a vendor's rules switch on or off (MessageRule.Name carries the member's name).</summary>
public enum BusinessLayerMessageType
{
    Account,
    News,
    AssetState,
    SymbolState,
    Quote,
    DOMQuote,
    Last,
    ClosePosition,
    OpenOrder,
    Licence,
}
