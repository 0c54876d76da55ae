namespace TradingPlatform.BusinessLayer;

public partial class Symbol
{
    /// <summary>The symbol that orders of this one trade on, where it is another one (null otherwise).</summary>
    public Symbol GetTradingSymbol()
        => this.TryGetTradingSymbolId(out var id)
            ? Core.Instance.GetSymbol(new GetSymbolRequestParameters { SymbolId = id }, this.ConnectionId)
            : null;
}
