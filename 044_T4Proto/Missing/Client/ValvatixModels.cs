using T4Proto.V1.Market;
using TradingPlatform.BusinessLayer;

namespace LorneRix;

// The client layer's names absent from the repository, written from their uses in LorneRix.cs (its exchange, symbol,
// search hit and account summary are the part's own classes by alias, Missing/GlobalUsings.cs).

/// <summary>The aggressor sides of the REST trade history (its "aggressorSide" texts).</summary>
internal static class ValvatixAggressorSide
{
    public const string Buy = "Buy";
    public const string Sell = "Sell";
}

/// <summary>Level-2 updates of a market (the depth messages after the first one of a subscription).</summary>
internal delegate void ValvatixLevel2Handler(ValvatixSymbol symbol, MarketDepth depth);

/// <summary>Whole-book snapshots of a market (the first depth message of a subscription).</summary>
internal delegate void ValvatixDomHandler(ValvatixSymbol symbol, MarketDepth depth);
