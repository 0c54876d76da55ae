using LorneRix.API.REST.Contracts;
using T4Proto.V1.Market;
using TradingPlatform.BusinessLayer;

namespace LorneRix;

// The client layer's models, absent from the repository and written from their uses in LorneRix.cs.

/// <summary>An exchange the user may see (from the REST exchange list).</summary>
internal class ValvatixExchange
{
    public string Id { get; set; }
    public string Name { get; set; }
    public string Description { get; set; }
}

/// <summary>
/// A resolved market: the REST market definition (all the fields the vendor shows) under the vendor's name, with the
/// id builder the vendor calls.
/// </summary>
internal class ValvatixSymbol : MarketDefinition
{
    public static string CreateID(string exchangeId, string contractId, string marketId) => BuildId(exchangeId, contractId, marketId);

    // The same id builder under the name the part's src/_ classes call it by (this class is their symbol 낷남).
    public static string 낿(string exchangeId, string contractId, string marketId) => BuildId(exchangeId, contractId, marketId);
}

/// <summary>A search hit: the REST market summary under the vendor's name.</summary>
internal class ValvatixSearchSymbol : MarketSummary
{
}

/// <summary>One account's figures, kept up to date by the account stream (the part's AccountInfo).</summary>
internal class ValvatixAccountSummary : AccountInfo
{
}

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
