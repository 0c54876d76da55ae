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
}

/// <summary>A search hit: the REST market summary under the vendor's name.</summary>
internal class ValvatixSearchSymbol : MarketSummary
{
}

/// <summary>One account's figures, kept up to date by the account stream (the part's AccountInfo).</summary>
internal class ValvatixAccountSummary : AccountInfo
{
}

/// <summary>A net position of one account in one market.</summary>
internal class ValvatixPosition
{
    public string PositionId { get; set; }
    public string AccountId { get; set; }
    public string SymbolId { get; set; }
    public Side Side { get; set; }
    public double Quantity { get; set; }
    public double OpenPrice { get; set; }
    public DateTime OpenTime { get; set; }
    public double UPL { get; set; }
}

/// <summary>An order as the broker last reported it.</summary>
internal class ValvatixOrderResponse
{
    public string Tag { get; set; }
    public string OrderId { get; set; }
    public string AccountId { get; set; }
    public string SymbolId { get; set; }
    public OrderStatus OrderStatus { get; set; }
    public string OriginalStatus { get; set; }
    public string OrderTypeId { get; set; }
    public Side Side { get; set; }
    public double TotalQuantity { get; set; }
    public double FilledQuantity { get; set; }
    public DateTime LastUpdateTime { get; set; }
    public double? LimitPrice { get; set; }
    public double? StopPrice { get; set; }
    public TimeInForce TimeInForce { get; set; }
    /// <summary>Signed price offsets of the bracket legs, as PlaceOrder sent them.</summary>
    public double? TakeProfit { get; set; }
    public double? StopLoss { get; set; }
    public string OrdersGroupId { get; set; }
    public bool HasSlTp => TakeProfit.HasValue || StopLoss.HasValue;
}

/// <summary>A fill.</summary>
internal class ValvatixTrade
{
    public string TradeId { get; set; }
    public string OrderId { get; set; }
    public string AccountId { get; set; }
    public string SymbolId { get; set; }
    public double? Price { get; set; }
    public Side Side { get; set; }
    public string OrderTypeId { get; set; }
    public double Quantity { get; set; }
    public DateTime DateTime { get; set; }
    public double? PNL { get; set; }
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
