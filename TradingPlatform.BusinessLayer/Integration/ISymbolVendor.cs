namespace TradingPlatform.BusinessLayer.Integration;

/// <summary>The part of a vendor that lists symbols, assets, exchanges, symbol types and rules (a sub-vendor of a <see cref="MultiVendor"/>).</summary>
public interface ISymbolVendor
{
    IList<MessageSymbol> GetSymbols(CancellationToken token);

    IList<MessageAsset> GetAssets(CancellationToken token);

    IList<MessageExchange> GetExchanges(CancellationToken token);

    MessageSymbolTypes GetSymbolTypes(CancellationToken token);

    IList<MessageRule> GetRules(CancellationToken token);
}
