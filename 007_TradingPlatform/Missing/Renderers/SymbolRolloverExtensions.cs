using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Renderers;

/// <summary>
/// The rollover rule of Renderers/SymbolExtensions.cs (left out of this build with the chart area it needs), for the
/// panels that offer a futures rollover.
/// </summary>
public static class SymbolRolloverExtensions
{
    public static bool IsAllowedForRollover(this Symbol symbol)
    {
        if (symbol == null)
            return false;

        // a symbol backed by a trading symbol defers to that symbol's rule
        Symbol tradingSymbol = symbol.GetTradingSymbol();
        if (tradingSymbol != null)
            return tradingSymbol.IsAllowedForRollover();

        // only futures with a set expiration date qualify, and they also need an underlier or root
        if (symbol.SymbolType != SymbolType.Futures || symbol.ExpirationDate == DateTime.MinValue)
            return false;

        return !string.IsNullOrEmpty(symbol.UnderlierId) || !string.IsNullOrEmpty(symbol.Root);
    }
}
