using HyperliquidVendor.API.REST.Responses;

namespace HyperliquidVendor;

/// <summary>
/// The perpetuals' reply as the part's HyperliquidPerpSymbolsResponseConverter reads it: the coins, and their market
/// data matched by position.
/// </summary>
internal class HyperliquidPerpSymbolsResponse
{
    public HyperliquidSymbol[] Symbols { get; set; }
    public HyperliquidPerpSymbolsMarketData[] MarketData { get; set; }
}
